Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports System.Runtime.Remoting


' Represents an object that captures a media host (remote or local) object and passes events
' to the hosting app domain's call context. 
' ----------------------------------------------------------------------------
Friend Class MediaHostWrapper
    Inherits WrapperBase(Of IMediaHost)
    Implements IMediaHost

#Region "Events"
    ' ============================================================================================================
    '   Events
    ' ============================================================================================================

    ' Key used to store the event handlers.
    ' ------------------------------------------------------------------------------------------------------------
    Private Shared ReadOnly FetcherBufferFullEvent As Object = New Object

    ' Event used to invoke registered delegates.
    ' ------------------------------------------------------------------------------------------------------------
    Public Custom Event FetcherBufferFull As EventHandler Implements IMediaHost.FetcherBufferFull
        AddHandler(value As EventHandler)
            ' Handlers are stored per instance under the shared key. Adding the same delegate
            ' twice makes it run twice.
            Me.AddHandler(FetcherBufferFullEvent, value)
        End AddHandler

        RemoveHandler(value As EventHandler)
            Me.RemoveHandler(FetcherBufferFullEvent, value)
        End RemoveHandler

        RaiseEvent(sender As Object, e As EventArgs)
            Me.RaiseEvent(FetcherBufferFullEvent, e)
        End RaiseEvent
    End Event

#End Region

#Region "Constructors"
    ' ============================================================================================================
    '   Constructor
    ' ============================================================================================================

    ' Creates a new instance of MediaHostWrapper
    ' ------------------------------------------------------------------------------------------------------------
    Public Sub New(actualObject As IMediaHost)
        MyBase.New(actualObject)
        ' This subscription routes FetcherBufferFull from the wrapped host to local
        ' subscribers through the base class, which drops handlers that fail with
        ' RemotingException. It stays in place until Dispose removes it.
        AddHandler actualObject.FetcherBufferFull, AddressOf OnFetcherBufferFull
    End Sub
#End Region

#Region "IMediaHost implementation"
    ' ============================================================================================================
    '   IMediaHost implementation
    ' ============================================================================================================
    ' Handles the underlying object's events, just passing them directly to the hosting app domain 
    ' (for the remoting calls).
    ' ------------------------------------------------------------------------------------------------------------
    Public Sub OnFetcherBufferFull(sender As Object, e As EventArgs)
        RaiseEvent FetcherBufferFull(Me, e)
    End Sub

    ' Sets the receiver to push any downloaded bytes.
    ' ------------------------------------------------------------------------------------------------------------
    Public Sub SetReceiver(receiver As IMediaDataReceiver) Implements IMediaHost.SetReceiver
        ' The host is not handed the argument as given. It gets the innermost wrapper or local
        ' object when that lives in this domain, otherwise a fresh wrapper from the factory.
        Me.ActualObject.SetReceiver(RewrapForLocalCall(receiver))
    End Sub

    ' Gets the Url to be used a data source.
    ' ------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Url() As String Implements IMediaHost.Url
        Get
            Return Me.ActualObject.Url
        End Get
    End Property

    ' Disposes the underlying object.
    ' ------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' After the base class has cleared the reference, this check makes repeated Dispose
        ' calls skip handler removal.
        If disposing AndAlso Not Me.ActualObject Is Nothing Then
            Try
                ' remove the potential handler.
                RemoveHandler Me.ActualObject.FetcherBufferFull, AddressOf OnFetcherBufferFull

            Catch ex As RemotingException
                ' Swallow these exceptions as we could be calling the object through the appDomain is being removed already.

            End Try
        End If

        ' This runs after the removal because the base class clears ActualObject and
        ' disconnects this wrapper.
        MyBase.Dispose(disposing)
    End Sub
#End Region
End Class
