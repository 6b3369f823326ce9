' Creates player components by interface type, from a constructible implementation type, a runtime
' Type, or an IFactory for remote components.
Namespace Interfaces

    Public Interface IPlayerComponentFactory


        Function CreateComponent(Of TInterfaceType, TImplementationType As {New, TInterfaceType})() As TInterfaceType

        Function CreateComponent(Of TInterfaceType)(implType As Type) As TInterfaceType


        Function CreateRemoteComponentByFactory(Of TInterfaceType)(factory As IFactory(Of TInterfaceType)) As TInterfaceType

    End Interface

End Namespace
