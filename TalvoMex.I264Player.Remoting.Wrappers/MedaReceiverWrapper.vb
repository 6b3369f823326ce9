' Wraps an IMediaDataReceiver so that callers talk to this object, which passes every property and
' method straight to the wrapped receiver and raises the receiver's four events again from itself.
' The constructor subscribes the On* handlers to the wrapped object's events. Each handler raises
' the matching custom event. That event keeps its subscribers in the base class's EventHandlerList
' under a shared key object and calls each subscriber in turn, with this wrapper as the sender.
' Dispose removes those subscriptions before the base class disposes the wrapped object and
' disconnects the wrapper from remoting.
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports System.Runtime.Remoting
Imports System.Runtime.InteropServices


' Represents an object that captures a media receiver (remote or local) object and passes events
' to the hosting app domain's call context. 
' ----------------------------------------------------------------------------
Friend Class MedaReceiverWrapper
    Inherits WrapperBase(Of IMediaDataReceiver)
    Implements IMediaDataReceiver

#Region "Events"
    ' ============================================================================================================
    '   Events
    ' ============================================================================================================

    ' Keys used to store the event handlers.
    ' ------------------------------------------------------------------------------------------------------------
    Private Shared ReadOnly BlockReceivedEvent As Object = New Object
    ''' <summary>
    ''' Each key is a separate object that is only compared by reference. The keys can be Shared
    ''' because every wrapper instance has its own handler list, so subscribers of different
    ''' instances never mix.
    ''' </summary>
    Private Shared ReadOnly DownloadCompleteEvent As Object = New Object
    Private Shared ReadOnly DataIntegrityErrorEvent As Object = New Object
    Private Shared ReadOnly DataCorruptionErrorEvent As Object = New Object

    ' Event used to invoke registered delegates.
    ' ------------------------------------------------------------------------------------------------------------
    Public Custom Event BlockReceived As EventHandler(Of BlockReceivedEventArgs) Implements IMediaDataReceiver.BlockReceived
        AddHandler(value As EventHandler(Of BlockReceivedEventArgs))
            ' Subscribers go into the base handler list and are not attached to the wrapped
            ' object. Adding the same delegate twice means it is called twice on each raise.
            Me.AddHandler(BlockReceivedEvent, value)
        End AddHandler

        RemoveHandler(value As EventHandler(Of BlockReceivedEventArgs))
            ' Removing a delegate that was never added leaves the list unchanged and raises no
            ' error.
            Me.RemoveHandler(BlockReceivedEvent, value)
        End RemoveHandler

        RaiseEvent(sender As Object, e As BlockReceivedEventArgs)
            ' The sender argument is dropped. The base RaiseEvent always passes this wrapper as
            ' the sender and returns at once when nobody is subscribed.
            Me.RaiseEvent(BlockReceivedEvent, e)
        End RaiseEvent
    End Event

    ' Event used to invoke registered delegates.
    ' ------------------------------------------------------------------------------------------------------------
    Public Custom Event DownloadComplete As EventHandler Implements IMediaDataReceiver.DownloadComplete
        AddHandler(value As EventHandler)
            ' Uses its own key, so DownloadComplete subscribers never receive block notifications.
            Me.AddHandler(DownloadCompleteEvent, value)
        End AddHandler

        RemoveHandler(value As EventHandler)
            Me.RemoveHandler(DownloadCompleteEvent, value)
        End RemoveHandler

        RaiseEvent(sender As Object, e As EventArgs)
            ' A subscriber that throws RemotingException during this raise is removed from the
            ' list. Any other exception propagates to the wrapped object's raising code.
            Me.RaiseEvent(DownloadCompleteEvent, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Same add, remove and raise pattern with a separate key. Reusing another event's key would
    ''' route these handlers to that event.
    ''' </summary>
    Public Custom Event DataIntegrityError As EventHandler Implements IMediaDataReceiver.DataIntegrityError
        AddHandler(value As EventHandler)
            Me.AddHandler(DataIntegrityErrorEvent, value)
        End AddHandler
        RemoveHandler(value As EventHandler)
            Me.RemoveHandler(DataIntegrityErrorEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            Me.RaiseEvent(DataIntegrityErrorEvent, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Registered under its own key so that corruption and integrity failures reach different
    ''' subscribers.
    ''' </summary>
    Public Custom Event DataCorruptionError As EventHandler Implements IMediaDataReceiver.DataCorruptionError
        AddHandler(value As EventHandler)
            Me.AddHandler(DataCorruptionErrorEvent, value)
        End AddHandler
        RemoveHandler(value As EventHandler)
            Me.RemoveHandler(DataCorruptionErrorEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            Me.RaiseEvent(DataCorruptionErrorEvent, e)
        End RaiseEvent
    End Event
#End Region

#Region "Constructors"
    ' ============================================================================================================
    '   Constructor
    ' ============================================================================================================

    ' Creates a new instance of MedaReceiverWrapper
    ' ------------------------------------------------------------------------------------------------------------
    Public Sub New(actualObject As IMediaDataReceiver)
        ' The base constructor throws ArgumentNullException for Nothing. That happens before the
        ' subscriptions below would dereference the argument.
        MyBase.New(actualObject)

        ' From here on the wrapped object holds delegates to this wrapper until Dispose removes
        ' them. The base RaiseEvent assumes it runs on the wrapped object's raising thread.
        AddHandler actualObject.BlockReceived, AddressOf OnBlockReceived
        AddHandler actualObject.DownloadComplete, AddressOf OnDownloadComplete
        AddHandler actualObject.DataIntegrityError, AddressOf OnDataIntegrityError
        AddHandler actualObject.DataCorruptionError, AddressOf OnDataCorruptionError
    End Sub
#End Region

#Region "IMediaDataReceiver implementation"
    ' ============================================================================================================
    '   IMediaDataReceiver implementation
    ' ============================================================================================================

    ' Gets the size of each block downloaded by the object.
    ' ------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property BlockSize() As Integer Implements IMediaDataReceiver.BlockSize
        Get
            ' Pure pass-through. If the wrapped object is remote, every read is a remoting call
            ' whose exceptions are not caught here.
            Return Me.ActualObject.BlockSize
        End Get
    End Property

    ' Gets the download speed (in bytes per second).
    ' ------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property DownloadSpeed() As Integer Implements IMediaDataReceiver.DownloadSpeed
        Get
            Return Me.ActualObject.DownloadSpeed
        End Get
    End Property

    ' Gets the file length.
    ' ------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property FileLength() As Long _
        Implements IMediaDataReceiver.FileLength
        Get
            ' Returned as a Long, exactly as the wrapped object reports it, so lengths above
            ' Integer range come through intact.
            Return Me.ActualObject.FileLength
        End Get
    End Property

    ' Gets the last requested block index.
    ' ------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property LastRequestedBlock() As Integer Implements IMediaDataReceiver.LastRequestedBlock
        Get
            Return Me.ActualObject.LastRequestedBlock
        End Get
    End Property

    ' Gets the Mime-type of the item to extract (when possible).
    ' ------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property MimeType() As String Implements IMediaDataReceiver.MimeType
        Get
            Return Me.ActualObject.MimeType
        End Get
    End Property

    ' Gets the percentage of bytes received so far (0-100)
    ' ------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property PercentCompleted() As Double Implements IMediaDataReceiver.PercentCompleted
        Get
            ' The 0-100 range comes from the wrapped object. This wrapper does not clamp or
            ' rescale the value.
            Return Me.ActualObject.PercentCompleted
        End Get
    End Property

    ' Gets the percentage of bytes received so far (0-100) for the given buffer
    ' ------------------------------------------------------------------------------------------------------------
    Public Function GetBlockCompletionPercentage(blockIndex As Integer) As Double _
        Implements IMediaDataReceiver.GetBlockCompletionPercentage
        ' The block index is forwarded unchecked, so out-of-range handling is up to the wrapped
        ' receiver.
        Return Me.ActualObject.GetBlockCompletionPercentage(blockIndex)
    End Function

    ' Initializes the media data receiver object.
    ' ------------------------------------------------------------------------------------------------------------
    Public Sub Initialize(initData As Object) Implements IMediaDataReceiver.Initialize
        ' The initialization data is passed through untouched as Object. Whatever the wrapped
        ' receiver requires of it still applies.
        Me.ActualObject.Initialize(initData)
    End Sub

    ' Handle the underlying object's events, just passing them directly to the hosting app domain 
    ' (for the remoting calls).
    ' ============================================================================================================
    Public Sub OnBlockReceived(sender As Object, e As BlockReceivedEventArgs)
        ' Re-raises with Me as the sender so that subscribers see the wrapper and never the
        ' wrapped object. The incoming sender is ignored.
        RaiseEvent BlockReceived(Me, e)
    End Sub

    Public Sub OnDownloadComplete(sender As Object, e As EventArgs)
        ' Same relay for DownloadComplete. The EventArgs instance is forwarded as received.
        RaiseEvent DownloadComplete(Me, e)
    End Sub

    Public Sub OnDataIntegrityError(sender As Object, e As EventArgs)
        ' Same relay for DataIntegrityError.
        RaiseEvent DataIntegrityError(Me, e)
    End Sub

    Public Sub OnDataCorruptionError(sender As Object, e As EventArgs)
        ' Same relay for DataCorruptionError.
        RaiseEvent DataCorruptionError(Me, e)
    End Sub

    ''' <summary>
    ''' Read live from the wrapped object on each access. Nothing is cached in the wrapper.
    ''' </summary>
    Public ReadOnly Property DataCorrupted() As Boolean Implements IMediaDataReceiver.DataCorrupted
        Get
            Return Me.ActualObject.DataCorrupted
        End Get
    End Property

    ''' <summary>
    ''' Forwarded as UInt64 without conversion.
    ''' </summary>
    Public ReadOnly Property WipReceivedData() As UInt64 Implements IMediaDataReceiver.WipReceivedData
        Get
            Return Me.ActualObject.WipReceivedData
        End Get
    End Property

    ''' <summary>
    ''' Forwarded as UInt64 without conversion, like WipReceivedData.
    ''' </summary>
    Public ReadOnly Property ReceivedData() As UInt64 Implements IMediaDataReceiver.ReceivedData
        Get
            Return Me.ActualObject.ReceivedData
        End Get
    End Property

    ''' <summary>
    ''' Forwarded directly. Any events the wrapped object raises as a result still flow through the
    ''' relays above.
    ''' </summary>
    Public Sub Cancel() Implements IMediaDataReceiver.Cancel
        Me.ActualObject.Cancel()
    End Sub

    Public ReadOnly Property SaveSupported() As Boolean Implements IMediaDataReceiver.SaveSupported
        Get
            ' Callers can check this before calling Save. The wrapper itself does not enforce it.
            Return Me.ActualObject.SaveSupported
        End Get
    End Property

    Public Function Save(path As String) As IO.FileInfo Implements IMediaDataReceiver.Save
        ' The path and the resulting FileInfo pass through unchanged.
        Return Me.ActualObject.Save(path)
    End Function

    ' Reads the bytes correponding to the given block index, and returns the number of bytes read.
    ' ------------------------------------------------------------------------------------------------------------
    Public Function ReadBlock(blockIndex As Integer, <Out()> buffer() As Byte, offset As Integer) As Integer Implements IMediaDataReceiver.ReadBlock
        ' The caller's buffer and offset are handed on unchanged. The returned byte count is
        ' whatever the wrapped receiver reports.
        Return Me.ActualObject.ReadBlock(blockIndex, buffer, offset)
    End Function

    ' Requests the receiver to start downloading the given block.
    ' ------------------------------------------------------------------------------------------------------------
    Public Function ReceiveBlock(blockIndex As Integer) As Boolean Implements IMediaDataReceiver.ReceiveBlock
        ' The Boolean result from the wrapped receiver is returned unchanged.
        Return Me.ActualObject.ReceiveBlock(blockIndex)
    End Function

    ' Disposes the underlying object.
    ' ------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Unhooking runs only on an explicit Dispose. The Nothing check also covers a second
        ' Dispose, because the base class clears the reference the first time.
        If disposing AndAlso Not Me.ActualObject Is Nothing Then
            ' These removals must run before MyBase.Dispose clears the reference. Otherwise the
            ' wrapped object would keep delegates pointing at a disconnected wrapper.
            Try
                ' Remove the potential handlers.
                RemoveHandler Me.ActualObject.BlockReceived, AddressOf OnBlockReceived
                ' Each RemoveHandler may be a remoting call. If one fails, the remaining removals
                ' in this block are skipped.
                RemoveHandler Me.ActualObject.DownloadComplete, AddressOf OnDownloadComplete
                RemoveHandler Me.ActualObject.DataIntegrityError, AddressOf OnDataIntegrityError
                RemoveHandler Me.ActualObject.DataCorruptionError, AddressOf OnDataCorruptionError

            Catch ex As RemotingException
                ' Swallow these exceptions as we could be calling the object through the appDomain is being removed already.

            End Try
        End If

        ' The base class disposes the wrapped object when it is IDisposable, drops the reference
        ' and disconnects this wrapper. Repeated calls do nothing further.
        MyBase.Dispose(disposing)
    End Sub
#End Region
End Class
