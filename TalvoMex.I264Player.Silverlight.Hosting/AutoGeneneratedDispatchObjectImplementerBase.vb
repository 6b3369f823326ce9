Imports System.Reflection

''' <summary>
''' Used for an automatic implementation of a COM object, typically used to expose managed objects to native script clients (Silverlight in this case).
''' </summary>
''' <remarks></remarks>
Public MustInherit Class AutoGeneneratedDispatchObjectImplementerBase
    Inherits DispatchObjectImplementerBase


    ''' <summary>
    ''' Methods declared directly on DispatchObjectImplementerBase stay hidden from script,
    ''' while those of derived classes are included.
    ''' </summary>
    Protected Overrides Function ShouldIncludeMethod(ByVal mi As System.Reflection.MethodInfo) As Boolean
        Return Not mi.DeclaringType.Equals(GetType(DispatchObjectImplementerBase))
    End Function

End Class
