''' <summary>
''' Pairs a collection of filters with a default result, and declares a filter that maps a trigger
''' parameter to Accept, Deny or Neutral.
''' </summary>
Public Interface IPropertyChangedFilterEvaluator
    Property DefaultFilterResult() As PropertyChangedTriggerFilterResult
    ReadOnly Property Filters() As PropertyChangedFilterCollection
End Interface

Public Interface IPropertyChangedFilter
    Function Filter(ByVal e As PropertyChangedTriggerParameter) As PropertyChangedTriggerFilterResult
End Interface
