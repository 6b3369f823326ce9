Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Namespace Configuration
''' <summary>
''' Json.NET contract resolver that raises events while contracts are built, letting callers see
''' each property and choose which instance a deserializer fills.
''' </summary>
Friend Class HookedDefaultContractResolver
    Inherits DefaultContractResolver

    Public Event CreatedProperty As EventHandler(Of CreatedPropertyEventArgs)
    ''' <summary>
    ''' Shared, so a handler receives object creations from every resolver and every thread and must
    ''' filter them itself.
    ''' </summary>
    Public Shared Event CreateObject As EventHandler(Of CreateObjectEventArgs)

    ''' <summary>
    ''' Built with a shared contract cache, so contracts are built once per type and CreatedProperty
    ''' fires only on that first build; the DefaultCreator wrapper still runs at every object
    ''' creation.
    ''' </summary>
    Private Shared ReadOnly _instance As New HookedDefaultContractResolver(True)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal shareCache As Boolean)
        MyBase.New(shareCache)
    End Sub

    ''' <summary>
    ''' Calls CreateContract directly, skipping the cache, so the property hooks run again.
    ''' </summary>
    Public Overridable Function ResolveContractWithoutCache(ByVal type As Type) As JsonContract
        Return CreateContract(type)
    End Function

    Protected Overrides Function CreateProperty(ByVal member As MemberInfo, ByVal memberSerialization As MemberSerialization) As JsonProperty
        Dim retProp As JsonProperty = MyBase.CreateProperty(member, memberSerialization)
        RaiseEvent CreatedProperty(Me, New CreatedPropertyEventArgs(member, retProp))
        Return retProp
    End Function

    Protected Overrides Function CreateObjectContract(ByVal objectType As Type) As JsonObjectContract
        Dim retObj As JsonObjectContract = MyBase.CreateObjectContract(objectType)
        If retObj IsNot Nothing Then
            Dim replacedDefault As Func(Of Object) = retObj.DefaultCreator
            ' The wrapper raises CreateObject each time an object is needed. A supplied instance
            ' is returned for the deserializer to populate; otherwise the original creator is
            ' called.
            retObj.DefaultCreator = Function()
                                        Dim args As New CreateObjectEventArgs(retObj)
                                        RaiseEvent CreateObject(Nothing, args)
                                        If args.CreatedObject IsNot Nothing Then
                                            Return args.CreatedObject
                                        Else
                                            Return replacedDefault()
                                        End If
                                    End Function
        End If
        Return retObj
    End Function

    Public Shared ReadOnly Property Instance() As HookedDefaultContractResolver
        Get
            Return _instance
        End Get
    End Property
End Class
End Namespace
