Imports System.Runtime.InteropServices
Namespace Interfaces.Components

    Public Interface IMediaDataReceiver
        Inherits IDisposable

        Event BlockReceived As EventHandler(Of BlockReceivedEventArgs)

        ''' <summary>
        ''' Block indexes count units of BlockSize bytes. For example, with BlockSize 512, byte 1000
        ''' lies in block 1.
        ''' </summary>
        ReadOnly Property BlockSize() As Integer

        ReadOnly Property FileLength() As Long

        ReadOnly Property MimeType() As String

        ReadOnly Property LastRequestedBlock() As Integer

        Sub Initialize(initData As Object)

        ReadOnly Property PercentCompleted() As Double

        Event DownloadComplete As EventHandler


        ''' <summary>
        ''' The caller allocates buffer, and data is written into it starting at offset.
        ''' </summary>
        Function ReadBlock(blockIndex As Integer, <Out()> ByVal buffer As Byte(), offset As Integer) As Integer
        Function ReceiveBlock(blockIndex As Integer) As Boolean

        Function GetBlockCompletionPercentage(blockIndex As Integer) As Double

        ReadOnly Property DownloadSpeed() As Integer

        Event DataIntegrityError As EventHandler

        Event DataCorruptionError As EventHandler

        ReadOnly Property DataCorrupted() As Boolean

        ''' <summary>
        ''' Bytes received so far, counting blocks that are not complete yet.
        ''' </summary>
        ReadOnly Property WipReceivedData() As UInt64

        ''' <summary>
        ''' Bytes of the complete blocks received so far.
        ''' </summary>
        ReadOnly Property ReceivedData() As UInt64

        ''' <summary>
        ''' Stops receiving.
        ''' </summary>
        Sub Cancel()

        ReadOnly Property SaveSupported() As Boolean

        ''' <summary>
        ''' Writes the whole media data to path.
        ''' </summary>
        Function Save(path As String) As IO.FileInfo

    End Interface
End Namespace
