''' <summary>
''' Carries a key and a value as event data; the constructor sets both strings once, and they are
''' then exposed read-only.
''' </summary>
<Serializable>
Public Class AnswerReceivedEventArgs
    Inherits EventArgs

    Private _key As String
    Private _value As String


    Public ReadOnly Property Value() As String
        Get
            Return _value
        End Get
    End Property

    Public ReadOnly Property Key() As String
        Get
            Return _key
        End Get
    End Property

    Public Sub New(key As String, value As String)
        _key = key
        _value = value
    End Sub

End Class
