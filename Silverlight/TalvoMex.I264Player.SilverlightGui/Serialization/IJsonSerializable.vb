' Declares converting an object to and from a Json.NET JObject.
Imports Newtonsoft.Json.Linq

Namespace Serialization
    Public Interface IJsonSerializable
        Sub Deserialize(ByVal jobj As JObject)
        Function Serialize() As JObject
    End Interface
End Namespace
