Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interactivity
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class VisualTreeDisposer

    ''' <summary>
    ''' Holds added visuals to user subtree.
    ''' </summary>
    Private _visuals As New Queue(Of DependencyObject)

    Private _visualsFILO As New Stack(Of DependencyObject)

    ''' <summary>
    ''' Adds visual to list of objects that must be disposed.
    ''' 
    ''' User of this class is able to add multiple objects.
    ''' This would most likely be done when having multiple
    ''' columns of data in a grid - adding row template after
    ''' row template to the user subtree.
    ''' </summary>
    ''' <param name="obj"></param>
    Public Sub Add(ByVal obj As DependencyObject)
        If obj Is Nothing Then Throw New ArgumentNullException("obj", "obj is nothing.")

        If _visuals.Contains(obj) Then
            ' only add items, which don't exist already in the queue
            Exit Sub
        End If

        _visuals.Enqueue(obj)
    End Sub

    ''' <summary>
    ''' User of this class is able to add multiple objects at once.
    ''' This would most likely be done when having multiple
    ''' columns of data in a grid - adding row template after
    ''' row template to the user subtree.
    ''' </summary>
    ''' <param name="objects"></param>
    Public Sub AddRange(ByVal objects As System.Collections.Generic.IEnumerable(Of DependencyObject))
        Me.AddRangeInternal(objects)
    End Sub

    ''' <summary>
    ''' User of this class is able to add multiple objects at once.
    ''' This would most likely be done when having multiple
    ''' columns of data in a grid - adding row template after
    ''' row template to the user subtree.
    ''' </summary>
    ''' <param name="objects"></param>
    Public Sub AddRange(ByVal objects As System.Collections.Generic.IEnumerable(Of FrameworkElement))
        Me.AddRangeInternal(objects)
    End Sub

    Private Sub AddRangeInternal(ByVal objects As System.Collections.IEnumerable)
        If objects Is Nothing Then Throw New System.ArgumentNullException("objects", "objects is nothing.")

        Dim item As DependencyObject
        For Each item In objects
            Me.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Begin disposing of the specified objects.
    ''' 
    ''' Use Dispatcher to pass disposing procedure to Dispatcher's thread.
    ''' </summary>
    ''' <remarks>
    ''' -	countof(_visuals) > 0
    ''' </remarks>
    Public Sub ExecuteAsync()
        Deployment.Current.Dispatcher.BeginInvoke(Sub() Me.DoDispose())
    End Sub

    ''' <summary>
    ''' Do the actual disposing work.
    ''' </summary>
    ''' <remarks>
    ''' -	user subtree visuals is popped from _visuals queue
    ''' -	disposes entire user subtree
    ''' -	disposes SL objects
    ''' 
    ''' When the whole user subtree is processed but when needed force
    ''' GC to cleanup all resources attached to user subtree (detached).
    ''' </remarks>
    Private Sub DoDispose()
        Dim i As Integer = 0

        ' continue disposing 
        Do While (i < 30 AndAlso _visuals.Count > 0)
            i += 1

            Dim visual As DependencyObject = _visuals.Dequeue()

            If TypeOf visual Is Image Then
                visual.ClearValue(Image.SourceProperty)
            End If

            'Collapse Image Source Property
            If TypeOf visual Is ItemsControl Then
                visual.ClearValue(ItemsControl.ItemsSourceProperty)
            End If
            'Collapse ItemsControl ItemsSource Property
            If TypeOf visual Is FrameworkElement Then
                visual.ClearValue(FrameworkElement.DataContextProperty)

                Dim visualStateGroup As VisualStateGroup
                For Each visualStateGroup In VisualStateManager.GetVisualStateGroups(TryCast(visual, FrameworkElement))
                    Dim transition As VisualTransition
                    For Each transition In visualStateGroup.Transitions
                        If Not transition.Storyboard Is Nothing Then
                            transition.Storyboard.Stop()
                            transition.Storyboard.Children.Clear()
                            transition.Storyboard = Nothing
                        End If
                    Next
                    visualStateGroup.Transitions.Clear()
                    Dim state As VisualState
                    For Each state In visualStateGroup.States
                        If Not state.Storyboard Is Nothing Then
                            state.Storyboard.Stop()
                            state.Storyboard.Children.Clear()
                            state.Storyboard = Nothing
                        End If
                    Next
                    visualStateGroup.States.Clear()
                Next
            End If
            'Collapse VisualStates
            Interaction.GetBehaviors(visual).Clear()
            Interaction.GetTriggers(visual).Clear()
            'Collapse Interaction Properties
            Try
                Dim j As Integer
                For j = 0 To (VisualTreeHelper.GetChildrenCount(visual) - 1)
                    _visuals.Enqueue(VisualTreeHelper.GetChild(visual, j))
                Next
            Catch ex As Exception
                Debug.Assert(False, ex.ToString)
            End Try

            _visualsFILO.Push(visual)
        Loop

        If _visuals.Count > 0 Then
            ExecuteAsync()
        Else

            Do While (i < 30 AndAlso _visualsFILO.Count > 0)
                Dim visual As DependencyObject = _visualsFILO.Pop()
                Dim i2 As Integer

                Dim fields As Reflection.FieldInfo() = visual.GetType.GetFields(System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public)
                For i2 = 0 To fields.Length - 1
                    Dim field1 As Reflection.FieldInfo = fields(i2)

                    If field1.FieldType.Equals(GetType(DependencyProperty)) Then
                        Try
                            visual.ClearValue(field1.GetValue(Nothing))
                        Catch ex As Exception

                        End Try
                    End If
                Next


                Dim itm As IDisposable = TryCast(visual, IDisposable)

                If Not itm Is Nothing Then
                    itm.Dispose()
                End If

                i += 1
            Loop

            If _visualsFILO.Count > 0 Then
                ExecuteAsync()
            Else
                Deployment.Current.Dispatcher.BeginInvoke(New System.Action(AddressOf GC.Collect))
            End If
        End If


    End Sub
End Class
