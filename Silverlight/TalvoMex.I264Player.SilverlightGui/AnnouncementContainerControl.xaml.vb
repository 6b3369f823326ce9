' Stacks the announcement contents found in ContentContainer and shows at most one of them, namely
' the last child whose IsShown is true. Each IsShownChanged from a child reruns UpdateVisibility,
' which collapses the other children and sets ShowContents, and ShowContents moves the control
' between the Visible and Hidden visual states. The two commands only change IsShown on children,
' so their effect on screen arrives through that same event path.
Imports System.ComponentModel
Imports System.ComponentModel.Composition
Imports TalvoMex.I264Player.SilverlightGui.Data
Imports TalvoMex.I264Player.SilverlightGui.Interop
Imports System.ComponentModel.Composition.Hosting
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Expression.Interactivity.Core

Partial Public Class AnnouncementContainerControl
    Inherits UserControl


    Public Shared ReadOnly ShowContentsProperty As DependencyProperty =
            DependencyProperty.Register("ShowContents", GetType(Boolean), GetType(AnnouncementContainerControl), New PropertyMetadata(CObj(True), AddressOf OnShowContentsChanged))

    Private Shared Sub OnShowContentsChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim s As AnnouncementContainerControl   = DirectCast(o, AnnouncementContainerControl)
        If s IsNot Nothing Then
            s.OnShowContentsChanged(CBool(e.OldValue), CBool(e.NewValue))
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the value actually changes; the transition is animated because the last
    ''' argument is True.
    ''' </summary>
    Protected Overridable Sub OnShowContentsChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
        VisualStateManager.GoToState(Me, If(newValue, "Visible", "Hidden"), True)
    End Sub

    Public Property ShowContents As Boolean
        Get
            Return CBool(GetValue(ShowContentsProperty))
        End Get
        Set(ByVal Value As Boolean)
            SetValue(ShowContentsProperty, Value)
        End Set
    End Property


    ''' <summary>
    ''' A new command object is created on each read; running it hides every content, which ends
    ''' with ShowContents set to False.
    ''' </summary>
    Public ReadOnly Property HideContentsCommand As ICommand
        Get
            Return New ActionCommand(New Action(Sub()
                                                    For Each content In _contents
                                                        content.IsShown = False
                                                    Next
                                                End Sub))
        End Get
    End Property

    Public ReadOnly Property HideTopContentCommand As ICommand
        Get
            Return New ActionCommand(New Action(Sub()
                                                    ' Because the list is reversed, later children win,
                                                    ' so this hides the content currently on screen; the
                                                    ' resulting IsShownChanged reveals the next shown
                                                    ' child below it, if there is one.
                                                    Dim topContent = _contents.Reverse.FirstOrDefault(Function(o) o.IsShown)
                                                    If topContent IsNot Nothing Then
                                                        topContent.IsShown = False
                                                    End If
                                                End Sub))
        End Get
    End Property

    Private _contents As IList(Of IAnnouncementControlContent)

    Private Sub UpdateVisibility()
        Dim anyContentShown = False

        ' Walks from the last child to the first: for children A, B, C with A and C shown, C
        ' becomes Visible, B and A Collapsed, and ShowContents is True.
        For Each state In _contents.Reverse
            CType(state, UIElement).Visibility = If(state.IsShown And Not anyContentShown, Visibility.Visible, Visibility.Collapsed)
            anyContentShown = anyContentShown Or state.IsShown
        Next

        ShowContents = anyContentShown
    End Sub

    Public Sub New()

        ' Required to initialize variables
        InitializeComponent()
        SelfBinder.DataContext = Me
        ' Each child must implement IAnnouncementControlContent or the cast fails here, and
        ' UpdateVisibility also casts each one to UIElement; the list is a snapshot, so children
        ' added later are not tracked.
        _contents = ContentContainer.Children.Cast(Of IAnnouncementControlContent)().ToList()

        For Each state In _contents
            AddHandler state.IsShownChanged, AddressOf OnContentIsShownChanged
        Next

        ' ShowContents defaults to True, so this call switches to the Hidden state when no child
        ' starts out shown.
        UpdateVisibility()
    End Sub

    Private Sub OnContentIsShownChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        UpdateVisibility()
    End Sub

End Class
