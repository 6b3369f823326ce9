' Supplies an ICryptoTransform from System.Security.Cryptography to callers that need a
' cryptographic transform.
Imports System.Security.Cryptography

Public Interface ICryptoTransformProvider
    Function GetTransform() As ICryptoTransform
End Interface
