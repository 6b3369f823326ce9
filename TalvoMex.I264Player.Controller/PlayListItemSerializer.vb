Imports TalvoMex.I264Player.MediaReceiver
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.Common

''' <summary>
''' 播放列表项序列化器
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class PlayListItemSerializer
	Private Sub New()
	End Sub

	''' <summary>
	''' 反序列化播放列表项
	''' </summary>
	''' <param name="filePath">文件路径</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function Deserialize(ByVal filePath As String) As IControllerPlayListItem
           If String.IsNullOrEmpty(filePath) Then
               Throw New ArgumentException("filePath is null or empty.", "filePath")
           End If
           If Not File.Exists(filePath) Then
               Throw New ArgumentException(String.Format("{0} doesn't exist. ", filePath), "filePath")
           End If

           Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter() With {.Binder = New SavedItemBinder()}
           Dim item As IControllerPlayListItem
           Using s As Stream = File.OpenRead(filePath)
               Dim lenBuf(3) As Byte
               s.Read(lenBuf, 0, lenBuf.Length)
               Dim serializedLen As Integer = BitConverter.ToInt32(lenBuf, 0)
               Dim buf(serializedLen - 1) As Byte
               If s.Read(buf, 0, buf.Length) < buf.Length Then
                   Throw New InvalidDataException("The movie file is invalid.")
               End If

               Using dms As New MemoryStream(buf, False)
                   Using cs As CryptoStream = TalvoMex.I264Player.Common.EncryptionManager.CreateDecryptStream(dms, CryptoStreamMode.Read)
                       Try
                           item = DirectCast(formatter.Deserialize(cs), IControllerPlayListItem)
                       Catch ex As System.Runtime.Serialization.SerializationException
                           Throw New InvalidDataException("The movie file is invalid.", ex)
                       End Try
                   End Using
               End Using

               If s.Position < s.Length Then
                   Using br As New BinaryReader(s)
                       Dim realLength As Long = br.ReadInt64()
                       Dim blockSize As Integer = br.ReadInt32
                       Dim padding As Long = s.Length - s.Position - realLength
                       If padding < 0 OrElse padding >= blockSize Then
                           Throw New InvalidDataException("realLength doesn't match the stream.")
                       End If

                       item.ChangeReceiver(GetType(CryptoTransformStreamMediaReceiver), New CryptoTransformStreamMediaReceiverInitData(realLength, blockSize, New LocalPlayListItemStreamFactory(filePath, s.Position), New CommonDecrypterCryptoTransformProvider()))
                   End Using
               End If
           End Using

           Return item
       End Function

       ''' <summary>
       ''' 将播放列表序列化到<see cref="Stream"/>，并保存 <see cref="IMediaDataReceiver"/> 的全部媒体总体
       ''' </summary>
       ''' <param name="stream">用于保存播放列表项的<see cref="Stream"/></param>
       ''' <param name="item">播放列表项</param>
       ''' <param name="receiver">媒体数据接收器</param>
       ''' <remarks></remarks>
       Public Shared Sub Serialize(ByVal stream As FileStream, ByVal item As IControllerPlayListItem, ByVal receiver As IMediaDataReceiver, ByVal progressReportSink As IProgressReportSink)
           If stream Is Nothing Then
               Throw New ArgumentNullException("stream", "stream is nothing.")
           End If
           If item Is Nothing Then
               Throw New ArgumentNullException("item", "item is nothing.")
           End If

           Serialize(CType(stream, Stream), item)

           ' 保存视频
           If receiver Is Nothing OrElse receiver.PercentCompleted < 1 Then
               Return
           End If

           ' 将FileLength和BlockSize写入流
           stream.Write(BitConverter.GetBytes(receiver.FileLength), 0, 8)
           stream.Write(BitConverter.GetBytes(receiver.BlockSize), 0, 4)

           Dim buf(receiver.BlockSize - 1) As Byte
           Dim cipher As Security.Cryptography.ICryptoTransform = EncryptionManager.AlgorithmWithoutPadding.CreateEncryptor

           '将文件保存到stream里
           Dim blockCount As Integer = receiver.GetBlockCount()
           For i As Integer = 0 To blockCount - 1
               receiver.ReadBlock(i, buf, 0)
               stream.Write(cipher.TransformFinalBlock(buf, 0, buf.Length), 0, buf.Length)
               If progressReportSink IsNot Nothing Then
                   progressReportSink.ReportProgress(i / blockCount)
               End If
               Thread.Sleep(10)
           Next i
       End Sub

       ''' <summary>
       ''' 将播放列表序列化到文件，并保存 <see cref="IMediaDataReceiver"/> 的全部媒体总体
       ''' </summary>
       ''' <param name="filePath">用于保存播放列表项的文件路径</param>
       ''' <param name="item">播放列表项</param>
       ''' <param name="receiver">媒体数据接收器</param>
       ''' <remarks></remarks>
       Public Shared Sub Serialize(ByVal filePath As String, ByVal item As IControllerPlayListItem, ByVal receiver As IMediaDataReceiver, ByVal progressReportSink As IProgressReportSink)
           If String.IsNullOrEmpty(filePath) Then
               Throw New ArgumentException("filePath is null or empty.", "filePath")
           End If
           If item Is Nothing Then
               Throw New ArgumentNullException("item", "item is null.")
           End If

           Using s As FileStream = File.Create(filePath)
               Serialize(s, item, receiver, progressReportSink)
           End Using
       End Sub

       ''' <summary>
       ''' 将播放列表项序列化到文件，不保存视频数据
       ''' </summary>
       ''' <param name="filePath">序列化到的文件路径</param>
       ''' <param name="item">播放列表项</param>
       ''' <remarks></remarks>
       Public Shared Sub Serialize(ByVal filePath As String, ByVal item As IControllerPlayListItem)
           Serialize(filePath, item, Nothing, Nothing)
       End Sub

       ''' <summary>
       ''' 将播放列表项序列化到流，不保存视频数据
       ''' </summary>
       ''' <param name="stream">序列化到的流</param>
       ''' <param name="item">播放列表项</param>
       ''' <remarks></remarks>
       Public Shared Sub Serialize(ByVal stream As Stream, ByVal item As IControllerPlayListItem)
           If stream Is Nothing Then
               Throw New ArgumentNullException("stream", "stream is null.")
           End If
           If Not stream.CanWrite Then
               Throw New ArgumentException("The stream is not writable.")
           End If
           If item Is Nothing Then
               Throw New ArgumentNullException("item", "item is null.")
           End If

           Using ms As New MemoryStream()
               Using cryptoStream As CryptoStream = EncryptionManager.CreateEncryptStream(ms, CryptoStreamMode.Write)
                   Dim f As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                   f.Serialize(cryptoStream, item)
                   cryptoStream.FlushFinalBlock()

                   stream.Write(BitConverter.GetBytes(CInt(ms.Length)), 0, 4)
                   ms.WriteTo(stream)
               End Using
           End Using
       End Sub

       ''' <summary>
       ''' Lets the formatter make only the types a saved item holds: this program's own, and the
       ''' framework's that they keep (a Type, the URL's query and its comparers), so the file can
       ''' name no other type to be made.
       ''' </summary>
       Private NotInheritable Class SavedItemBinder
           Inherits Runtime.Serialization.SerializationBinder

           Private Shared ReadOnly FrameworkTypes As Type() = {GetType(Object), GetType(Specialized.NameValueCollection), GetType(ArrayList),
               GetType(CaseInsensitiveHashCodeProvider), GetType(CaseInsensitiveComparer), GetType(Globalization.CompareInfo),
               GetType(Object).Assembly.GetType("System.UnitySerializationHolder"), GetType(Object).Assembly.GetType("System.OrdinalComparer"),
               GetType(Object).Assembly.GetType("System.CultureAwareComparer")}

           Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
               Dim name As String = New Reflection.AssemblyName(assemblyName).Name
               If name.StartsWith("I264Player.") OrElse name.StartsWith("TalvoMex.") Then
                   Return Nothing
               End If
               Dim type As Type = Array.Find(FrameworkTypes, Function(t) t IsNot Nothing AndAlso t.FullName = typeName AndAlso t.Assembly.GetName().Name = name)
               If type Is Nothing Then
                   Throw New Runtime.Serialization.SerializationException(String.Format("A saved item holds no {0}.", typeName))
               End If
               Return type
           End Function
       End Class
   End Class
