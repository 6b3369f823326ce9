''' <summary>
''' Splits one received output line into a key and a value.
''' </summary>
<Serializable()> _
Friend Class IdReceivedEventArgs
    Inherits StandardStreamDataReceivedEventArgs

    Private _key As String
    Private _value As String

    Public Sub New(ByVal data As String)
        MyBase.New(data)
        ' The first three characters are dropped and the text is split at the first "=" only, so
        ' "ID_X=a=b" gives key "X" and value "a=b"; with no "=", Value becomes "true".
        Dim components As String() = data.Substring(3).Split(New Char() {"="c}, 2)
        _key = components(0)
        _value = If(components.Length > 1, components(1), "true")
    End Sub

    Public ReadOnly Property Key() As String
        Get
            Return _key
        End Get
    End Property

    Public ReadOnly Property Value() As String
        Get
            Return _value
        End Get
    End Property
End Class
