' Runs its inner actions only when a property-change notification passes a configurable filter
' list. Invoke takes the trigger's parameter, hands itself to EvaluateFilters as the evaluator so
' the checks use this instance's Filters and DefaultFilterResult, and calls InvokeActions only on
' a true result.
Imports System.Windows
Imports System.Windows.Interactivity

<DefaultTrigger(GetType(FilteredPropertyChangedTriggerAction), GetType(PropertyChangedTrigger))> _
Public Class FilteredPropertyChangedTriggerAction
    Inherits ActionDecoratorBase(Of DependencyObject)
    Implements IPropertyChangedFilterEvaluator

    Private ReadOnly _filters As PropertyChangedFilterCollection = New PropertyChangedFilterCollection()

    Private _defaultFilterResult As PropertyChangedTriggerFilterResult = PropertyChangedTriggerFilterResult.Accept
    Public Property DefaultFilterResult As PropertyChangedTriggerFilterResult Implements IPropertyChangedFilterEvaluator.DefaultFilterResult
        Get
            Return Me._defaultFilterResult
        End Get
        Set(ByVal value As PropertyChangedTriggerFilterResult)
            Me._defaultFilterResult = value
        End Set
    End Property

    Public ReadOnly Property Filters As PropertyChangedFilterCollection Implements IPropertyChangedFilterEvaluator.Filters
        Get
            Return Me._filters
        End Get
    End Property

    Protected Overrides Sub Invoke(ByVal parameter As Object)
        ' A parameter of any other type trips the debug assertion but still reaches InvokeActions
        ' unfiltered; in release builds only the unfiltered call remains.
        If Not TypeOf parameter Is PropertyChangedTriggerParameter Then
            Debug.Assert(False)
            InvokeActions(parameter)
            Return
        End If

        Dim triggerParameter As PropertyChangedTriggerParameter = CType(parameter, PropertyChangedTriggerParameter)
        If PropertyChangedFilterExtensions.EvaluateFilters(Me, triggerParameter) Then
            InvokeActions(parameter)
        End If
    End Sub

End Class

''' <summary>
''' A non-generic subclass of List, giving the filter list a concrete type that XAML can name.
''' </summary>
Public Class PropertyChangedFilterCollection
    Inherits System.Collections.Generic.List(Of IPropertyChangedFilter)
End Class
