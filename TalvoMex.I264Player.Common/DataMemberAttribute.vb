''' <summary>
''' Marks a property or field as a data member and holds no values of its own.
''' </summary>
<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)> _
Public NotInheritable Class DataMemberAttribute
    Inherits Attribute

    Public Sub New()
    End Sub

End Class
