' Trigger action that, when fired, reads a public instance property named by CommandName from the
' command source by reflection, treats its value as an ICommand and executes it with
' CommandParameter if CanExecute allows. The source is CommandSource when set, otherwise the
' element the action is attached to. The property is looked up on every invoke, so a command
' replaced on the source is picked up. A missing property, a property whose type is not ICommand,
' or a null value each throw InvalidOperationException.
Imports System.Windows
Imports System.Windows.Interactivity

Public Class InvokeCommandAction
    Inherits TargetedTriggerAction(Of DependencyObject)

    Protected Overrides Sub Invoke(parameter As Object)
        ' A null source makes the whole invoke a no-op.
        Dim source = GetCommandSource()

        If source IsNot Nothing Then
            ' Looks the property up on the runtime type of the source, not on a declared type, so
            ' properties of derived view models are found.
            Dim commandProperty = source.[GetType]().GetProperty(Me.CommandName,
                System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
            If commandProperty Is Nothing Then
                Throw New InvalidOperationException(String.Format("Can't find command property {0} on {1}.",
                    CommandName, AssociatedObject.[GetType]().FullName))
            End If

            ' IsAssignableFrom accepts properties declared as ICommand or as any type implementing
            ' it.
            If Not GetType(System.Windows.Input.ICommand).IsAssignableFrom(commandProperty.PropertyType) Then
                Throw New InvalidOperationException(String.Format("Property {0} on {1} is not ICommand.",
                    CommandName, AssociatedObject.[GetType]().FullName))
            End If

            Dim command = DirectCast(commandProperty.GetValue(source, Nothing), System.Windows.Input.ICommand)
            If command Is Nothing Then
                Throw New InvalidOperationException(String.Format("Got null from property {0} on {1}.",
                    CommandName, AssociatedObject.[GetType]().FullName))
            End If

            ' If CanExecute returns false, nothing is executed and no error is raised.
            If command.CanExecute(CommandParameter) Then
                command.Execute(CommandParameter)
            End If
        End If
    End Sub

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
    End Sub


    Private _commandName As String
    ''' <summary>
    ''' A plain CLR property, not a dependency property, so it can only be set as a literal and
    ''' cannot be the target of a binding.
    ''' </summary>
    Public Property CommandName() As String
        Get
            Return _commandName
        End Get
        Set(value As String)
            If Not String.Equals(value, _commandName) Then
                _commandName = value
            End If
        End Set
    End Property


#Region "CommandParameter"
    ''' <summary>
    ''' Dependency property with a null default, so the parameter can be data bound.
    ''' </summary>
    Public Shared ReadOnly CommandParameterProperty As DependencyProperty =
        DependencyProperty.Register("CommandParameter", GetType(Object), GetType(InvokeCommandAction), Nothing)
    Public Property CommandParameter() As Object
        Get
            Return GetValue(CommandParameterProperty)
        End Get
        Set(value As Object)
            SetValue(CommandParameterProperty, value)
        End Set
    End Property
#End Region


#Region "CommandSource"
    ''' <summary>
    ''' Typed as FrameworkElement, so only elements can serve as an explicit command source.
    ''' </summary>
    Public Shared ReadOnly CommandSourceProperty As DependencyProperty =
      DependencyProperty.Register("CommandSource", GetType(FrameworkElement), GetType(InvokeCommandAction),
        New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnCommandSourceChanged))
    Private Shared Sub OnCommandSourceChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl = DirectCast(o, InvokeCommandAction)
        If ctl IsNot Nothing Then
            ctl.OnCommandSourceChanged(DirectCast(e.OldValue, FrameworkElement), DirectCast(e.NewValue, FrameworkElement))
        End If
    End Sub

    ''' <summary>
    ''' Empty hook that subclasses can override to react when CommandSource changes.
    ''' </summary>
    Protected Overridable Sub OnCommandSourceChanged(oldValue As FrameworkElement, newValue As FrameworkElement)
    End Sub

    Public Property CommandSource() As FrameworkElement
        Get
            Return CType(GetValue(CommandSourceProperty), FrameworkElement)
        End Get

        Set(value As FrameworkElement)
            SetValue(CommandSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Falls back to the associated object whenever CommandSource is null.
    ''' </summary>
    Protected Overridable Function GetCommandSource() As Object
        If CommandSource Is Nothing Then
            Return AssociatedObject
        End If
        Return CommandSource
    End Function
#End Region
End Class
