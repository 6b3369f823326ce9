Imports Newtonsoft.Json
Imports System.Windows
Imports System.Windows.Interactivity
Imports TalvoMex.I264Player.SilverlightGui.Profile

Namespace Interactivity.Profile
''' <summary>
''' Fires its actions when the shared sign-in dialog shows (TriggerOn Visible, the default) or hides
''' (TriggerOn Collapsed).
''' </summary>
Public Class LoginUIManagerTrigger
    Inherits TriggerBase(Of DependencyObject)

    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' TriggerOn defaults to Visible, so a trigger that never sets it fires when the dialog shows;
    ''' each change is routed through OnTriggerOnChanged with the old and new values.
    ''' </summary>
    Public Shared ReadOnly TriggerOnProperty As DependencyProperty = _
DependencyProperty.Register("TriggerOn", _
GetType(Visibility), GetType(LoginUIManagerTrigger), New PropertyMetadata(Visibility.Visible, AddressOf OnTriggerOnChanged))


    ''' <summary>
    ''' Shared property-changed callback: casts the owning object back to this trigger and forwards
    ''' both values, unboxed to Visibility, to the overridable instance hook.
    ''' </summary>
    Private Shared Sub OnTriggerOnChanged(ByVal o As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim myTrigger As LoginUIManagerTrigger = CType(o, LoginUIManagerTrigger)
        If Not myTrigger Is Nothing Then
            myTrigger.OnTriggerOnChanged(CType(e.OldValue, Visibility), CType(e.NewValue, Visibility))
        End If
    End Sub

    ''' <summary>
    ''' Empty in this class; a subclass can override it to react when TriggerOn changes.
    ''' </summary>
    Protected Overridable Sub OnTriggerOnChanged(ByVal oldValue As Visibility, ByVal newValue As Visibility)
    End Sub

    Public Property TriggerOn() As Visibility
        Get
            Return CType(GetValue(TriggerOnProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(TriggerOnProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Runs actions with a Nothing parameter only when TriggerOn is Visible; otherwise the show
    ''' event is ignored.
    ''' </summary>
    Private Sub OnShow(sender As Object, e As EventArgs)
        If TriggerOn = Visibility.Visible Then
            InvokeActions(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Mirror of OnShow: only a Collapsed setting fires on hide, so each trigger answers just one
    ''' of the two events.
    ''' </summary>
    Private Sub OnHide(sender As Object, e As EventArgs)
        If TriggerOn = Visibility.Collapsed Then
            InvokeActions(Nothing)
        End If
    End Sub

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        ' These are shared events. OnDetaching must remove both handlers, or the events keep this
        ' trigger alive and keep firing it.
        AddHandler LoginUIManager.NotifyShow, AddressOf OnShow
        AddHandler LoginUIManager.NotifyHide, AddressOf OnHide
    End Sub

    ''' <summary>
    ''' Removing handlers built from the same AddressOf targets matches the ones added in
    ''' OnAttached.
    ''' </summary>
    Protected Overrides Sub OnDetaching()
        RemoveHandler LoginUIManager.NotifyShow, AddressOf OnShow
        RemoveHandler LoginUIManager.NotifyHide, AddressOf OnHide
        MyBase.OnDetaching()
    End Sub
End Class
End Namespace
