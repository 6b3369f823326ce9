' Message box dialog whose shown buttons are picked by a flags value and whose outcome is the flag
' of the button pressed. Setting VisibleButtons filters the AvailableButtons resource, whose
' XamlTuple2 entries carry a MessageBoxButtons flag in Item2, down to the entries whose flag is
' set, and publishes them as VisibleButtonsItemsSource for the XAML to show. Each button's command
' writes its flag into MessageBoxResult and closes the dialog. Opening the dialog resets the
' result to None, so a result read after closing reflects only the last showing. All state lives
' in dependency properties with overridable change hooks.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel.Composition
Imports Microsoft.Expression.Interactivity.Core
Imports System.Windows.Input
Imports System.Diagnostics
Imports System.Linq

<Export()>
Public Partial Class MessageBox

#Region "VisibleButtonsItemsSource Dependency Property"
    ''' <summary>
    ''' Identifies the VisibleButtonsItemsSource dependency property.
    ''' </summary>
    Public Shared ReadOnly VisibleButtonsItemsSourceProperty As DependencyProperty =
       DependencyProperty.Register("VisibleButtonsItemsSource",
       GetType(IEnumerable), GetType(MessageBox), New PropertyMetadata(
                                            DependencyProperty.UnsetValue,
                                            AddressOf OnVisibleButtonsItemsSourceChanged))

    ''' <summary>
    ''' Shared change callback named in the property metadata; it casts the sender and forwards the
    ''' old and new values to the overridable instance hook. The other properties here follow the
    ''' same pattern.
    ''' </summary>
    Private Shared Sub OnVisibleButtonsItemsSourceChanged(ByVal o As DependencyObject,
                                              ByVal e As DependencyPropertyChangedEventArgs)
        Dim target As MessageBox = CType(o, MessageBox)

        If target IsNot Nothing Then
            target.OnVisibleButtonsItemsSourceChanged(CType(e.OldValue, IEnumerable),
                         CType(e.NewValue, IEnumerable))
        End If
    End Sub


    ''' <summary>
    ''' Empty by default; override to react when the filtered button list is replaced.
    ''' </summary>
    Protected Overridable Sub OnVisibleButtonsItemsSourceChanged(ByVal oldValue As IEnumerable,
                                                           ByVal newValue As IEnumerable)
    End Sub

    ''' <summary>
    ''' Gets a list of available buttons to press in the message box.
    ''' This property is read-only and internally set.
    ''' </summary>
    Public Property VisibleButtonsItemsSource As IEnumerable
        Get
            Return CType(GetValue(VisibleButtonsItemsSourceProperty), IEnumerable)
        End Get
        Private Set(ByVal value As IEnumerable)
            ' The setter is private, so in this class the list is only replaced by
            ' OnVisibleButtonsChanged.
            SetValue(VisibleButtonsItemsSourceProperty, value)
        End Set
    End Property
#End Region

#Region "CustomButtonContents Dependency Property"
    ''' <summary>
    ''' Identifies the CustomButtonContents dependency property.
    ''' </summary>
    Public Shared ReadOnly CustomButtonContentsProperty As DependencyProperty =
       DependencyProperty.Register("CustomButtonContents",
       GetType(IList), GetType(MessageBox), New PropertyMetadata(
                                            DependencyProperty.UnsetValue,
                                            AddressOf OnCustomButtonContentsChanged))

    Private Shared Sub OnCustomButtonContentsChanged(ByVal o As DependencyObject,
                                              ByVal e As DependencyPropertyChangedEventArgs)
        Dim target As MessageBox = CType(o, MessageBox)

        If target IsNot Nothing Then
            target.OnCustomButtonContentsChanged(CType(e.OldValue, IList),
                         CType(e.NewValue, IList))
        End If
    End Sub

    ''' <summary>
    ''' Empty by default, like the other change hooks; override to react to a new list of custom
    ''' button contents.
    ''' </summary>
    Protected Overridable Sub OnCustomButtonContentsChanged(ByVal oldValue As IList,
                                                           ByVal newValue As IList)
    End Sub

    Public Property CustomButtonContents As IList
        Get
            Return CType(GetValue(CustomButtonContentsProperty), IList)
        End Get
        Set(ByVal value As IList)
            SetValue(CustomButtonContentsProperty, value)
        End Set
    End Property
#End Region

#Region "Message Dependency Property"
    ''' <summary>
    ''' Identifies the Message dependency property.
    ''' </summary>
    Public Shared ReadOnly MessageProperty As DependencyProperty =
       DependencyProperty.Register("Message",
       GetType(Object), GetType(MessageBox), New PropertyMetadata(
                                            DependencyProperty.UnsetValue,
                                            AddressOf OnMessageChanged))

    Private Shared Sub OnMessageChanged(ByVal o As DependencyObject,
                                              ByVal e As DependencyPropertyChangedEventArgs)
        Dim target As MessageBox = CType(o, MessageBox)

        If target IsNot Nothing Then
            ' Message is typed Object, so the old and new values pass through without a cast and
            ' any content can be shown.
            target.OnMessageChanged(e.OldValue,
                         e.NewValue)
        End If
    End Sub


    Protected Overridable Sub OnMessageChanged(ByVal oldValue As Object,
                                                           ByVal newValue As Object)
    End Sub


    ''' <summary>
    ''' Gets or sets the message displayed in the message box.
    ''' </summary>
    Public Property Message As Object
        Get
            Return GetValue(MessageProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(MessageProperty, value)
        End Set
    End Property
#End Region

#Region "MessageBoxResult Dependency Property"
    ''' <summary>
    ''' Identifies the MessageBoxResult dependency property.
    ''' </summary>
    Public Shared ReadOnly MessageBoxResultProperty As DependencyProperty =
       DependencyProperty.Register("MessageBoxResult",
       GetType(MessageBoxButtons), GetType(MessageBox), New PropertyMetadata(
                                            MessageBoxButtons.None,
                                            AddressOf OnMessageBoxResultChanged))

    Private Shared Sub OnMessageBoxResultChanged(ByVal o As DependencyObject,
                                              ByVal e As DependencyPropertyChangedEventArgs)
        Dim target As MessageBox = CType(o, MessageBox)

        If target IsNot Nothing Then
            target.OnMessageBoxResultChanged(CType(e.OldValue, MessageBoxButtons),
                         CType(e.NewValue, MessageBoxButtons))
        End If
    End Sub

    Protected Overridable Sub OnMessageBoxResultChanged(
                    ByVal oldValue As MessageBoxButtons,
                    ByVal newValue As MessageBoxButtons)

        ' Only traces the new result; Debug.WriteLine is conditional on DEBUG, so release builds
        ' do nothing here.
        Debug.WriteLine("OnMessageBoxResultChanged: {0}", newValue)
    End Sub


    ''' <summary>
    ''' Gets or sets the message box result.
    ''' </summary>
    Public Property MessageBoxResult() As MessageBoxButtons
        Get
            Return CType(GetValue(MessageBoxResultProperty), MessageBoxButtons)
        End Get
        Set(ByVal value As MessageBoxButtons)
            SetValue(MessageBoxResultProperty, value)
        End Set
    End Property
#End Region

#Region "VisibleButtons Dependency Property"
    ''' <summary>
    ''' Identifies the VisibleButtons dependency property.
    ''' </summary>
    Public Shared ReadOnly VisibleButtonsProperty As DependencyProperty =
       DependencyProperty.Register("VisibleButtons",
       GetType(MessageBoxButtons), GetType(MessageBox), New PropertyMetadata(
                                            MessageBoxButtons.None,
                                            AddressOf OnVisibleButtonsChanged))

    Private Shared Sub OnVisibleButtonsChanged(ByVal o As DependencyObject,
                                              ByVal e As DependencyPropertyChangedEventArgs)
        Dim target As MessageBox = CType(o, MessageBox)

        If target IsNot Nothing Then
            target.OnVisibleButtonsChanged(CType(e.OldValue, MessageBoxButtons),
                         CType(e.NewValue, MessageBoxButtons))
        End If
    End Sub


    ''' <summary>
    ''' Dependency properties only call back on a real change, so setting the same flags again does
    ''' not rebuild the list. Leaving the default None means this never runs, and
    ''' VisibleButtonsItemsSource keeps its default.
    ''' </summary>
    Protected Overridable Sub OnVisibleButtonsChanged(
                    ByVal oldValue As MessageBoxButtons,
                    ByVal newValue As MessageBoxButtons)

        ' Keeps, in resource order, each AvailableButtons entry whose Item2 flag is contained in
        ' newValue: with two flags set, only the two entries carrying them survive.
        ' Enum.HasFlag(None) is true, so an entry whose Item2 is None would pass any filter. The
        ' query is deferred, so the resource is read again and Item2 cast again each time the list
        ' is enumerated.
        VisibleButtonsItemsSource =
            From t As XamlTuple2 In CType(Me.Resources("AvailableButtons"), IEnumerable)
            Where CType(newValue, MessageBoxButtons).HasFlag(CType(t.Item2, MessageBoxButtons))
    End Sub

    ''' <summary>
    ''' Gets or sets the visible buttons to be displayed in the message box
    ''' </summary>
    Public Property VisibleButtons As MessageBoxButtons
        Get
            Return CType(GetValue(VisibleButtonsProperty), MessageBoxButtons)
        End Get
        Set(ByVal value As MessageBoxButtons)
            SetValue(VisibleButtonsProperty, value)
        End Set
    End Property
#End Region

    Public Sub New()
        InitializeComponent()
        ' Bindings under SelfBinder resolve against this dialog's own properties.
        SelfBinder.DataContext = Me
    End Sub

    Public ReadOnly Property ButtonClickCommand As ICommand
        Get
            ' A new command is built on every read of this property; p is cast straight to
            ' MessageBoxButtons, so the button's command parameter must hold such a value.
            Return New ActionCommand(Sub(p)
                                         ' The result is stored before closing, so anything
                                         ' reacting to the close already sees the chosen button.
                                         MessageBoxResult = CType(p, MessageBoxButtons)
                                         Me.Close()
                                     End Sub)
        End Get
    End Property

    Protected Overrides Sub OnOpened()
        MyBase.OnOpened()
        ' Reset after the base open logic so each showing starts with no result; if the value is
        ' already None, no change callback fires.
        MessageBoxResult = MessageBoxButtons.None
    End Sub
End Class
