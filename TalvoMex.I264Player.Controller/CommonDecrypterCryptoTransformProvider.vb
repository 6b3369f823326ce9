Imports System.Security.Cryptography
Imports TalvoMex.I264Player.Common

''' <summary>
''' Decrypts what PlayListItemSerializer encrypted: blocks encrypted one by one with
''' EncryptionManager's algorithm without padding.
''' </summary>
<Serializable()> _
Public Class CommonDecrypterCryptoTransformProvider
    Implements ICryptoTransformProvider

    Public Function GetTransform() As ICryptoTransform Implements ICryptoTransformProvider.GetTransform
        Return EncryptionManager.AlgorithmWithoutPadding.CreateDecryptor()
    End Function
End Class
