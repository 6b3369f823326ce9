' Attribute that can be applied only once to a class, linking it to a ConfigurationUIBase-derived
' type.
Namespace Configuration
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)> _
Public Class ConfigurationUIAttribute
    Inherits Attribute

    Private _type As Type

    Public ReadOnly Property Type() As Type
        Get
            Return _type
        End Get
    End Property

    Public Sub New(ByVal type As Type)
        ' IsAssignableFrom also accepts ConfigurationUIBase itself.
        If Not GetType(ConfigurationUIBase).IsAssignableFrom(type) Then
            Throw New ArgumentException("type must be descendant of ConfiguraionUIBase.", "type")
        End If

        Me._type = type
    End Sub

End Class
End Namespace
