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
End Module
