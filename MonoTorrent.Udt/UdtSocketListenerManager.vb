Imports System.Net
Imports System.Threading
Imports UDT

''' <summary>
''' Takes a connection that has reached this process and returns True when it keeps it.
''' </summary>
Public Delegate Function UdtSocketProcessor(socket As UDTSocket) As Boolean

''' <summary>
''' Hands the UDT connections that reach this process - accepted on UdtSocketManager.LocalPort, or
''' made by NAT traversal - to the registered processors, the latest first, until one keeps it; a
''' connection that none keeps is closed.
''' </summary>
Public NotInheritable Class UdtSocketListenerManager

    Private Shared ReadOnly _processors As New List(Of UdtSocketProcessor)
    Private Shared WithEvents _listener As UdtSocketAsyncListener

    ''' <summary>
    ''' Starts accepting connections on UdtSocketManager.LocalPort, once per process.
    ''' </summary>
    Public Shared Sub Start()
        SyncLock _processors
            If _listener IsNot Nothing Then Return
            Dim socket = UdtSocketManager.CreateSocket()
            UdtSocketManager.LocalPort = DirectCast(socket.LocalEndPoint, IPEndPoint).Port
            socket.Listen(100)
            _listener = New UdtSocketAsyncListener(socket)
            _listener.Start()
        End SyncLock
    End Sub

    Public Shared Sub RegisterProcessor(processor As UdtSocketProcessor)
        SyncLock _processors
            _processors.Add(processor)
        End SyncLock
    End Sub

    Public Shared Sub UnregisterProcessor(processor As UdtSocketProcessor)
        SyncLock _processors
            _processors.Remove(processor)
        End SyncLock
    End Sub

    Public Shared Sub ProcessConnection(socket As UDTSocket)
        Dim processors As UdtSocketProcessor()
        SyncLock _processors
            processors = _processors.ToArray()
        End SyncLock
        For i = processors.Length - 1 To 0 Step -1
            If processors(i)(socket) Then Return
        Next
        socket.Close()
    End Sub

    Private Shared Sub _listener_AcceptedSocket(sender As Object, e As AcceptedSocketEventArgs) Handles _listener.AcceptedSocket
        ' Off the UDT polling thread, which the processors would otherwise hold up.
        ThreadPool.QueueUserWorkItem(Sub() ProcessConnection(e.Socket))
    End Sub

    Private Shared Sub _listener_CriticalError(sender As Object, e As ErrorEventArgs) Handles _listener.CriticalError
        SyncLock _processors
            _listener.Dispose()
            _listener = Nothing
        End SyncLock
        Start()
    End Sub

End Class
