' Stores objects in IPersistentStorage as compact JSON text under a key and reads them back with
' Json.NET. When GetValueNoThrow returns Nothing for a key, the load methods return the default of
' T: Nothing for classes, zero or False for value types.
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports Newtonsoft.Json
Imports System
Imports System.Runtime.CompilerServices

Module IPersistentStorageExtensions
    <Extension()>
    Sub SaveObject(ByVal storage As IPersistentStorage, key As String, obj As Object)
        storage.SetValue(key, JsonConvert.SerializeObject(obj, Formatting.None))
    End Sub
    <Extension()>
    Sub SaveObject(ByVal storage As IPersistentStorage, key As String, obj As Object, settings As JsonSerializerSettings)
        storage.SetValue(key, JsonConvert.SerializeObject(obj, Formatting.None, settings))
    End Sub
    <Extension()>
    Function LoadObjectOrDefault(Of T)(ByVal storage As IPersistentStorage, key As String, settings As JsonSerializerSettings) As T
        Dim s = storage.GetValueNoThrow(key)
        ' Only a Nothing value counts as missing, and any other stored text goes to the
        ' deserializer.
        If s Is Nothing Then
            Return Nothing
        End If

        Return JsonConvert.DeserializeObject(Of T)(s, settings)
    End Function
    <Extension()>
    Function LoadObjectOrDefault(Of T)(ByVal storage As IPersistentStorage, key As String) As T
        Dim s = storage.GetValueNoThrow(key)
        If s Is Nothing Then
            Return Nothing
        End If

        Return JsonConvert.DeserializeObject(Of T)(s)
    End Function
End Module
