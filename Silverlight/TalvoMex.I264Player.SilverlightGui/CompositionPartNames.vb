''' <summary>
''' Module used to define the name used in the parts exported in the container.
''' </summary>
''' <remarks></remarks>
Friend Module CompositionPartNames

  ''' <summary>
  ''' Contract name for pages.
  ''' </summary>
  ''' <remarks></remarks>
  Public Const PARTNAME_PAGECONTAINER As String = "PageContainer"

End Module
