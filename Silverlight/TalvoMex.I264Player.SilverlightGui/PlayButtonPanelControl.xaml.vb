' Code-behind for a panel control with two dependency properties: the MovieItem it acts on and the
' visibility of its add-to-favorite button. Each property's static change callback forwards the
' old and new values to an overridable instance method. Both instance methods are empty here, so
' overriding them is how a subclass reacts to changes. The constructor sets the SelfBinder
' element's DataContext to the control itself, so markup bindings under it can reach these
' properties.
Imports System.Windows
Imports System.Windows.Controls
Imports TalvoMex.I264Player.SilverlightGui.Data

Partial Public Class PlayButtonPanelControl
    Inherits UserControl

    ''' <summary>
    ''' The change callback runs only when the stored value actually changes, and it forwards to the
    ''' instance OnActiveItemChanged.
    ''' </summary>
    Public Shared ReadOnly ActiveItemProperty As DependencyProperty = DependencyProperty.Register( _
    "ActiveItem", GetType(MovieItem), GetType(PlayButtonPanelControl), _
    New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnActiveItemChanged)))

    ''' <summary>
    ''' The property reads Visible until a setter or binding supplies another value.
    ''' </summary>
    Public Shared ReadOnly AddToFavoriteButtonVisibilityProperty As DependencyProperty = _
    DependencyProperty.Register("AddToFavoriteButtonVisibility", GetType(Visibility), GetType(PlayButtonPanelControl), _
    New PropertyMetadata(Visibility.Visible, New PropertyChangedCallback(AddressOf OnAddToFavoriteButtonVisibilityChanged)))

    Private Shared Sub OnAddToFavoriteButtonVisibilityChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' TryCast yields Nothing for any other DependencyObject type, so forwarding is skipped
        ' instead of throwing.
        Dim p = TryCast(o, PlayButtonPanelControl)
        If p IsNot Nothing Then
            p.OnAddToFavoriteButtonVisibilityChanged(CType(e.OldValue, Visibility), CType(e.NewValue, Visibility))
        End If
    End Sub

    Protected Overridable Sub OnAddToFavoriteButtonVisibilityChanged(oldValue As Visibility, newValue As Visibility)
    End Sub


    Public Property AddToFavoriteButtonVisibility As Visibility
        Get
            Return CType(GetValue(AddToFavoriteButtonVisibilityProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(AddToFavoriteButtonVisibilityProperty, value)
        End Set
    End Property

    Private Shared Sub OnActiveItemChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim p = CType(o, PlayButtonPanelControl)
        If p IsNot Nothing Then
            p.OnActiveItemChanged(CType(e.OldValue, MovieItem), CType(e.NewValue, MovieItem))
        End If
    End Sub
    Protected Overridable Sub OnActiveItemChanged(oldValue As MovieItem, newValue As MovieItem)
    End Sub
    ''' <summary>
    ''' Bindings and styles call SetValue directly and bypass this setter, so change logic belongs
    ''' in OnActiveItemChanged.
    ''' </summary>
    Public Property ActiveItem As MovieItem
        Get
            Return CType(GetValue(ActiveItemProperty), MovieItem)
        End Get
        Set(ByVal value As MovieItem)
            SetValue(ActiveItemProperty, value)
        End Set
    End Property
    Public Sub New()
        InitializeComponent()
        ' Only SelfBinder gets this DataContext; the control's own DataContext is still inherited
        ' from its parent.
        SelfBinder.DataContext = Me
    End Sub
End Class
