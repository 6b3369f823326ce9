Imports System.Reflection
Imports Newtonsoft.Json.Serialization

Namespace Configuration
''' <summary>
''' Carries the reflected member and the JsonProperty that Json.NET built for it. It is raised from
''' CreateProperty before the property is returned, so handlers can inspect or adjust it; both
''' values are required.
''' </summary>
Friend Class CreatedPropertyEventArgs
    Inherits EventArgs

    Private _member As MemberInfo
    Private _contract As JsonProperty

    Public Sub New(ByVal member As MemberInfo, ByVal contract As JsonProperty)
        If member Is Nothing Then
            Throw New ArgumentNullException("member", "member is nothing.")
        End If
        If contract Is Nothing Then
            Throw New ArgumentNullException("contract", "contract is nothing.")
        End If

        _member = member
        _contract = contract
    End Sub

    Public ReadOnly Property Member() As MemberInfo
        Get
            Return _member
        End Get
    End Property

    Public ReadOnly Property Contract() As JsonProperty
        Get
            Return _contract
        End Get
    End Property
End Class
End Namespace
