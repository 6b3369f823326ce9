' Accepts loopback connections on a port the system picks and turns each one into a
' SimpleHttpContext. BeginGetContext and EndGetContext follow the Begin/End pattern over
' TcpListener.BeginAcceptTcpClient. They pass an AsyncResultWrapper, so both the callback and
' EndGetContext receive the wrapper instead of the socket's own result.
Imports System.Net
Imports System.Net.Sockets
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Diagnostics

Namespace Http
    Public Class SimpleHttpListener
        Inherits PlayerComponentBase

        Private _listener As TcpListener
        Private disposedValue As Boolean = False        ' To detect redundant calls

        Public Sub New()
            ' Port 0 lets the system choose a free port; read LocalEndPoint after Start to learn
            ' which one.
            _listener = New TcpListener(IPAddress.Loopback, 0)

        End Sub

        Public Sub Start()
            _listener.Start()
        End Sub

        Public Sub [Stop]()
            _listener.Stop()
        End Sub

        Public ReadOnly Property LocalEndPoint As EndPoint
            Get
                Return _listener.LocalEndpoint
            End Get
        End Property

        Public Function BeginGetContext(ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            Dim wrapper As New AsyncResultWrapper(Of TcpListener)(callback, _listener)
            With wrapper
                ' The accept can complete and run CallbackHandler before this assignment happens;
                ' the wrapper's getters wait until it is set.
                .ActualResult = _listener.BeginAcceptTcpClient(AddressOf .CallbackHandler, state)
            End With
            Return wrapper
        End Function

        Public Function EndGetContext(ByVal ar As IAsyncResult) As SimpleHttpContext
            Dim wrapper = CType(ar, AsyncResultWrapper(Of TcpListener))
            Try
                ' Ends the accept and then blocks while the new context reads the request headers.
                ' A NullReferenceException here is reported as an ObjectDisposedException for this
                ' listener.
                Return New SimpleHttpContext(wrapper.TargetObject.EndAcceptTcpClient(wrapper.ActualResult))
            Catch ex As NullReferenceException
                Throw New ObjectDisposedException(Me.GetType.Name, ex)
            End Try
        End Function

        ''' <summary>
        ''' Stops the listener only once, then always hands on to the base class disposal.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If _listener IsNot Nothing Then
                        _listener.Stop()
                        _listener = Nothing
                    End If
                End If
            End If
            Me.disposedValue = True

            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
