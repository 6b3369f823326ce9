' Supplies one shared symmetric cipher whose key material is derived per machine. The shared
' constructor builds a password from a fixed prefix plus, on Windows, the vendor, product and
' serial strings of the system drive's storage device. It stretches that password with
' Rfc2898DeriveBytes into 64 bytes. Both Algorithm properties lazily build Rijndael instances
' whose key and IV are cut from those bytes. The stream helpers wrap a stream with the padded
' instance, so decrypting needs the same derivation inputs as encrypting.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports log4net
Imports TalvoMex.I264Player.Common.Diagnostics

Public NotInheritable Class EncryptionManager
	''' <summary>
	''' Must cover key plus IV. With Rijndael's default 256-bit key and 128-bit block, that is 32 +
	''' 16 = 48 bytes.
	''' </summary>
	Private Const KEY_SIZE As Integer = 64

	Private Shared _key As Byte()
	Private Shared _algorithm As SymmetricAlgorithm
	Private Shared _algorithmWithoutPadding As SymmetricAlgorithm
	Private Shared ReadOnly StaticLog As ILog = LoggingUtils.GetStaticLog(GetType(EncryptionManager))

	''' <summary>
	''' Copies a zero-terminated byte string from rawData, one char per byte. An offset of 0 or less
	''' means the field is absent, and copying stops at a zero byte or the array end.
	''' </summary>
	Private Shared Sub AppendIfAvailable(ByVal keyBuilder As StringBuilder, ByVal rawData As Byte(), ByVal offset As Integer)
		If (offset <= 0) Then
			Return
		End If

		While (offset < rawData.Length AndAlso rawData(offset) <> 0)
			keyBuilder.Append(Convert.ToChar(rawData(offset)))
			offset += 1
		End While
	End Sub

	Shared Sub New()
		Dim entropy = Encoding.UTF8.GetBytes("i264player-enc-common-key")
		Dim keyBuilder = New StringBuilder
		keyBuilder.Append("I264Player.Services")

		Dim deviceDesc As Win32Utils.Native.STORAGE_DEVICE_DESCRIPTOR
		Dim rawData As Byte()
		' The root of the system folder is queried. Off Windows, or if the query fails, the
		' password is the prefix alone.
		If Utils.IsRunningOnWindows AndAlso Win32Utils.QueryStorageDeviceDescriptor(Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System)), deviceDesc, rawData) Then
			AppendIfAvailable(keyBuilder, rawData, deviceDesc.VendorIdOffset)
			AppendIfAvailable(keyBuilder, rawData, deviceDesc.ProductIdOffset)
			AppendIfAvailable(keyBuilder, rawData, deviceDesc.SerialNumberOffset)
		End If

		' The iteration count equals the salt's length in bytes.
		Dim deriver As New Rfc2898DeriveBytes(keyBuilder.ToString, entropy, entropy.Length)
		_key = deriver.GetBytes(KEY_SIZE)
	End Sub

	Private Shared Function CreateAlgorithm(ByVal encryptionKey As Byte()) As SymmetricAlgorithm
		Dim result As SymmetricAlgorithm = Rijndael.Create()

		' Key is the first KeySize/8 bytes, 32 by default.
		Dim realKey = New Byte(result.KeySize \ 8 - 1) {}
		Array.Copy(encryptionKey, 0, realKey, 0, realKey.Length)
		result.Key = realKey

           Dim iv = New Byte(result.BlockSize \ 8 - 1) {}
           ' IV follows the key: bytes 32 to 47 with the defaults.
           Array.Copy(encryptionKey, realKey.Length, iv, 0, iv.Length)
           result.IV = iv

		Return result
	End Function

	Public Shared ReadOnly Property Algorithm As SymmetricAlgorithm
		Get
			' Built on first access, then reused.
			If (_algorithm Is Nothing) Then
				_algorithm = EncryptionManager.CreateAlgorithm(_key)
			End If
			Return EncryptionManager._algorithm
		End Get
	End Property

	Public Shared ReadOnly Property AlgorithmWithoutPadding As SymmetricAlgorithm
		Get
			If (_algorithmWithoutPadding Is Nothing) Then
				Dim newAlgorithm = EncryptionManager.CreateAlgorithm(_key)
				' Same key and IV as Algorithm, but without padding, so input lengths must be
				' whole 16-byte blocks.
				newAlgorithm.Padding = PaddingMode.None
				_algorithmWithoutPadding = newAlgorithm
			End If

			Return EncryptionManager._algorithmWithoutPadding
		End Get
	End Property

	''' <summary>
	''' The mode decides whether the CryptoStream reads from or writes to innerStream.
	''' </summary>
	Public Shared Function CreateEncryptStream(ByVal innerStream As Stream, ByVal mode As CryptoStreamMode) As CryptoStream
		Return New CryptoStream(innerStream, EncryptionManager.Algorithm.CreateEncryptor(), mode)
	End Function

	Public Shared Function CreateDecryptStream(ByVal innerStream As Stream, ByVal mode As CryptoStreamMode) As CryptoStream
		Return New CryptoStream(innerStream, EncryptionManager.Algorithm.CreateDecryptor(), mode)
	End Function

	''' <summary>
	''' Only shared members are used; no instances.
	''' </summary>
	Private Sub New()
	End Sub
End Class
