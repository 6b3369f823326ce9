' Serializes an object to JSON once, at construction, and returns that string to script callers
' through GetJson, so later changes to the object are not reflected.
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Imports Newtonsoft.Json
Imports System
Imports System.Windows.Browser

''' <summary>
''' JsonMarshaler
''' </summary>
<ScriptableType>
Public Class JsonMarshaler
    Implements IJsonMarshaler

    Private _json As String

    Public Sub New(obj As Object)
        If obj Is Nothing Then
            Throw New ArgumentNullException("obj", "obj is nothing.")
        End If

        _json = JsonConvert.SerializeObject(obj)
    End Sub
    Public Function GetJson() As String Implements IJsonMarshaler.GetJson
        Return _json
    End Function
End Class
