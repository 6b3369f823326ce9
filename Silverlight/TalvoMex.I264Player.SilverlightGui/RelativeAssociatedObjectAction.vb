' Trigger action decorator whose wrapped actions run against an element found relative to the
' attached object, not the attached object itself. FindTarget walks up visual parents when Type is
' Ancestor, otherwise down through children. It counts elements that pass IsConditionSatisfied
' (TargetName and TargetTypeName) until Level of them have been passed. The result is exposed
' through the overridden AssociatedObjectForActions, resolved on first read and cached in _target
' until detach. Invoke does nothing in design mode.
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Linq
Imports System.Collections.Generic
Imports System.Windows

Public Class RelativeAssociatedObjectAction
    Inherits ActionDecoratorBase(Of DependencyObject)

    ''' <summary>
    ''' Cached target; later changes to the tree, Level, Type or the target conditions do not
    ''' trigger a new search until the action is detached.
    ''' </summary>
    Private _target As DependencyObject

    Public Shared ReadOnly TargetTypeNameProperty As DependencyProperty = DependencyProperty.Register("TargetTypeName", GetType(String), GetType(RelativeAssociatedObjectAction), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnTargetTypeNameChanged)))
    Public Shared ReadOnly TargetNameProperty As DependencyProperty = DependencyProperty.Register("TargetName", GetType(String), GetType(RelativeAssociatedObjectAction), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnTargetNameChanged)))
    Public Shared ReadOnly TypeProperty As DependencyProperty = DependencyProperty.Register("Type", GetType(RelativeAssociatedObjectType), GetType(RelativeAssociatedObjectAction), New PropertyMetadata(RelativeAssociatedObjectType.Ancestor, New PropertyChangedCallback(AddressOf OnTypeChanged)))
    ''' <summary>
    ''' A Level of 1 means the first matching element is the target.
    ''' </summary>
    Public Shared ReadOnly LevelProperty As DependencyProperty = DependencyProperty.Register("Level", GetType(Integer), GetType(RelativeAssociatedObjectAction), New PropertyMetadata(1, New PropertyChangedCallback(AddressOf OnLevelChanged)))

    Private Shared Sub OnLevelChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim obj As RelativeAssociatedObjectAction = CType(o, RelativeAssociatedObjectAction)
        If obj IsNot Nothing Then
            obj.OnLevelChanged(CInt(e.OldValue), CInt(e.NewValue))
        End If
    End Sub

    ''' <summary>
    ''' Provides a secondary handler for the Level property changed event.
    ''' </summary>
    ''' <param name="oldValue">The old value.</param>
    ''' <param name="newValue">The new value.</param>
    Protected Overridable Sub OnLevelChanged(ByVal oldValue As Integer, ByVal newValue As Integer)
        ' Values below 1 are forced back to 1. Setting Level here re-enters this handler with 1,
        ' which passes, and Debug.Assert flags the bad value in debug builds.
        If newValue < 1 Then
            Debug.Assert(False)
            Level = 1
        End If
    End Sub

    ''' <summary>
    ''' Gets or sets how many matching elements are passed before the target is found.
    ''' </summary>
    Public Property Level() As Integer
        Get
            Return CInt(GetValue(LevelProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(LevelProperty, value)
        End Set
    End Property

    Private Shared Sub OnTypeChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim obj As RelativeAssociatedObjectAction = CType(o, RelativeAssociatedObjectAction)
        If obj IsNot Nothing Then
            obj.OnTypeChanged(CType(e.OldValue, RelativeAssociatedObjectType), CType(e.NewValue, RelativeAssociatedObjectType))
        End If
    End Sub

    ''' <summary>
    ''' Provides a secondary handler for the Type property changed event.
    ''' </summary>
    ''' <param name="oldValue">The old value.</param>
    ''' <param name="newValue">The new value.</param>
    Protected Overridable Sub OnTypeChanged(ByVal oldValue As RelativeAssociatedObjectType, ByVal newValue As RelativeAssociatedObjectType)

    End Sub

    ''' <summary>
    ''' Gets or sets whether the target is searched among the ancestors or the children.
    ''' </summary>
    Public Property [Type]() As RelativeAssociatedObjectType
        Get
            Return CType(GetValue(TypeProperty), RelativeAssociatedObjectType)
        End Get
        Set(ByVal value As RelativeAssociatedObjectType)
            SetValue(TypeProperty, value)
        End Set
    End Property

    Private Shared Sub OnTargetNameChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim obj As RelativeAssociatedObjectAction = CType(o, RelativeAssociatedObjectAction)
        If obj IsNot Nothing Then
            obj.OnTargetNameChanged(CStr(e.OldValue), CStr(e.NewValue))
        End If
    End Sub

    ''' <summary>
    ''' Provides a secondary handler for the TargetName property changed event.
    ''' </summary>
    ''' <param name="oldValue">The old value.</param>
    ''' <param name="newValue">The new value.</param>
    Protected Overridable Sub OnTargetNameChanged(ByVal oldValue As String, ByVal newValue As String)

    End Sub

    ''' <summary>
    ''' Gets or sets the name the target element must have.
    ''' </summary>
    Public Property TargetName() As String
        Get
            Return CStr(GetValue(TargetNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TargetNameProperty, value)
        End Set
    End Property

    Private Shared Sub OnTargetTypeNameChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim obj As RelativeAssociatedObjectAction = CType(o, RelativeAssociatedObjectAction)
        If obj IsNot Nothing Then
            obj.OnTargetTypeNameChanged(CStr(e.OldValue), CStr(e.NewValue))
        End If
    End Sub

    ''' <summary>
    ''' Provides a secondary handler for the TargetTypeName property changed event.
    ''' </summary>
    ''' <param name="oldValue">The old value.</param>
    ''' <param name="newValue">The new value.</param>
    Protected Overridable Sub OnTargetTypeNameChanged(ByVal oldValue As String, ByVal newValue As String)

    End Sub

    ''' <summary>
    ''' Gets or sets the type name the target element must have.
    ''' </summary>
    Public Property TargetTypeName() As String
        Get
            Return CStr(GetValue(TargetTypeNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TargetTypeNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Both conditions must hold, and an empty condition is skipped, so with neither set every
    ''' element matches.
    ''' </summary>
    Protected Overridable Function IsConditionSatisfied(ByVal obj As DependencyObject) As Boolean
        If Not String.IsNullOrEmpty(TargetName) Then
            If Not TypeOf obj Is FrameworkElement OrElse Not String.Equals(TargetName, CType(obj, FrameworkElement).Name) Then
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(TargetTypeName) Then
            ' A name Type.GetType can resolve matches instances of that type or any subclass. An
            ' unresolvable name, such as a bare class name without namespace, must equal the
            ' runtime type's short Name exactly, so subclasses do not match.
            Dim targetType As System.Type = System.Type.GetType(TargetTypeName, False)
            If targetType Is Nothing Then
                If Not obj.GetType().Name.Equals(TargetTypeName) Then
                    Return False
                End If
            ElseIf Not targetType.IsInstanceOfType(obj) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' The starting element is tested first, so with Level 1 an attached object that itself matches
    ''' is returned. Each match decrements levelsLeft; with Level 2, the first match leaves 1 and
    ''' the second reaches 0 and is returned.
    ''' </summary>
    Private Function FindAncestorTarget(ByVal reference As DependencyObject, ByVal levelsLeft As Integer) As DependencyObject
        Dim root As UIElement = Application.Current.RootVisual
        While reference IsNot Nothing
            If IsConditionSatisfied(reference) Then
                levelsLeft -= 1
                If levelsLeft <= 0 Then
                    Return reference
                End If
            End If
            reference = VisualTreeHelper.GetParent(reference)
            ' The walk stops on reaching the root visual, which is never tested, or at the top of
            ' the tree when the parent is Nothing.
            If reference Is root Then
                Return Nothing
            End If
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' The starting element itself is not tested. Non-matching children are searched breadth-first,
    ''' while a matching child counts as one level and only its own subtree is searched,
    ''' recursively, for the remaining levels. Example with Level 2: the first matching descendant M
    ''' is found, then M's subtree is searched for a Level 1 match. If that fails, the outer search
    ''' moves on to M's siblings, but M's subtree is not queued again.
    ''' </summary>
    Private Function FindChildTarget(ByVal reference As DependencyObject, ByVal levelsLeft As Integer) As DependencyObject
        Dim pending As New Queue(Of DependencyObject)()
        pending.Enqueue(reference)
        While pending.Count > 0
            Dim current As DependencyObject = pending.Dequeue()
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(current) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(current, i)
                If IsConditionSatisfied(child) Then
                    If levelsLeft <= 1 Then
                        Return child
                    End If
                    Dim found As DependencyObject = FindChildTarget(child, levelsLeft - 1)
                    If found IsNot Nothing Then
                        Return found
                    End If
                Else
                    pending.Enqueue(child)
                End If
            Next
        End While
        Return Nothing
    End Function

    Private Function FindTarget() As DependencyObject
        If AssociatedObject Is Nothing Then
            ' A search needs a starting element, so use before attachment is an error instead of a
            ' silent Nothing.
            Throw New InvalidOperationException("The action is not attached.")
        End If
        If Me.Type = RelativeAssociatedObjectType.Ancestor Then
            Return FindAncestorTarget(AssociatedObject, Level)
        End If
        Return FindChildTarget(AssociatedObject, Level)
    End Function

    Protected Overrides ReadOnly Property AssociatedObjectForActions As DependencyObject
        Get
            ' The search runs once on first read; if it finds nothing, the exception surfaces at
            ' that first use and nothing is cached.
            If _target Is Nothing Then
                _target = FindTarget()
                If _target Is Nothing Then
                    Throw New InvalidOperationException("Can't find target.")
                End If
            End If
            Return _target
        End Get
    End Property

    Protected Overrides Sub OnDetaching()
        ' Dropping the cache makes a later re-attachment search afresh.
        _target = Nothing
        MyBase.OnDetaching()
    End Sub

    Protected Overrides Sub Invoke(ByVal parameter As Object)
        ' Nothing runs while Utils.IsDesignMode is true.
        If Utils.IsDesignMode Then
            Return
        End If
        MyBase.Invoke(parameter)
    End Sub
End Class
