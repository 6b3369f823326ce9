' Holds one auto-start entry: ServiceHost.Main loads Type with Type.GetType and invokes its public
' static parameterless method named MethodName. Each value lives in the base Item store under its
' JSON key, and Name alone decides equality, so Distinct can drop repeats.
Imports Newtonsoft.Json
Imports TalvoMex.I264Player.Common.Configuration

Public Class AutoStartElement
    Inherits PlayerComponentConfigurationBase

    Private Const propName_MethodName = "method"
    Private Const propName_Type = "type"
    Private Const propName_Name = "name"

    ''' <summary>
    ''' Required.Always makes Json.NET reject an entry whose key is missing or null; the other two
    ''' keys do the same.
    ''' </summary>
    <JsonProperty(Required:=Required.Always, PropertyName:=propName_Name)> _
    Public Property Name() As String
        Get
            Return CType(Item(propName_Name), String)
        End Get
        Set(ByVal value As String)
            Item(propName_Name) = value
        End Set
    End Property
    <JsonProperty(Required:=Required.Always, PropertyName:=propName_Type)> _
    Public Property Type() As String
        Get
            Return CType(Item(propName_Type), String)
        End Get
        Set(ByVal value As String)
            Item(propName_Type) = value
        End Set
    End Property
    <JsonProperty(Required:=Required.Always, PropertyName:=propName_MethodName)> _
    Public Property MethodName() As String
        Get
            Return CType(Item(propName_MethodName), String)
        End Get
        Set(ByVal value As String)
            Item(propName_MethodName) = value
        End Set
    End Property

    'Equality operator overrides--we need this for cleaning up duplicates from the config file
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim element As AutoStartElement = TryCast(obj, AutoStartElement)
        If element Is Nothing Then
            Return False
        Else
            ' The comparison is ordinal, case-sensitive and ignores Type and MethodName, so two
            ' entries named "A" with different methods are duplicates, and Distinct keeps the
            ' first.
            Return String.Equals(Me.Name, element.Name)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' A null Name hashes like an empty one, so two null Names, which are equal, share a hash.
        Return If(Me.Name, String.Empty).GetHashCode()
    End Function

End Class
