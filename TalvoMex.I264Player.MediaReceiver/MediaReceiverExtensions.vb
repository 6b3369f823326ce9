Imports System.Runtime.CompilerServices
Imports TalvoMex.I264Player.Common.Interfaces.Components

Public Module MediaReceiverExtensions
    ''' <summary>
    ''' Gets the total block numer of the file.
    ''' </summary>
    ''' <param name="Me">The media data receive that returns the block number.</param>
    ''' <remarks>It refers to <see cref="IMediaDataRecevier.FileLength" /> and <see cref="IMediaDataRecevier.BlockSize" /></remarks>
    <Extension()>
    Public Function GetBlockCount(ByVal [Me] As IMediaDataReceiver) As Integer
        ' The / operator divides as Double, so a partial last block counts: 100000 bytes at 65536
        ' gives Ceiling(1.53) = 2. CInt throws past Integer.MaxValue.
        Return CInt(Math.Ceiling([Me].FileLength / [Me].BlockSize))
    End Function

    ''' <summary>
    ''' Writes the receiver's whole data to path, block by block, and returns the file written.
    ''' </summary>
    <Extension()>
    Public Function SaveBlocks(ByVal [Me] As IMediaDataReceiver, ByVal path As String) As IO.FileInfo
        If [Me].PercentCompleted < 1 Then
            Throw New InvalidOperationException("The data has not been received completely.")
        End If
        Dim buffer([Me].BlockSize - 1) As Byte
        Using output = IO.File.Create(path)
            For i = 0 To [Me].GetBlockCount() - 1
                output.Write(buffer, 0, [Me].ReadBlock(i, buffer, 0))
            Next
        End Using
        Return New IO.FileInfo(path)
    End Function
End Module
