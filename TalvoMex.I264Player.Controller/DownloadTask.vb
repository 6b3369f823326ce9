' Adapts a media data receiver to the download task and operation progress interfaces. The
' constructor attaches to the receiver's integrity, corruption and completion events and turns
' them into OperationError, DownloadCompleted and OperationComplete, and Dispose disposes the
' receiver and detaches those handlers. Progress values are read live from the receiver on each
' access, and the Progress, Speed and Size aliases reuse PercentCompleted, TransferSpeed and
' FileLength. Saving either serializes the play list item together with the receiver or asks the
' receiver to write the raw data.
Imports TalvoMex.I264Player.Common.Converters
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.Common.Interfaces
Imports System.IO

<Serializable> _
Public Class DownloadTask
    Inherits ProgressDisplayingComponentBase
    Implements IDownloadTask, ISavableOperationProgress

    Private _dataReceiver As IMediaDataReceiver
    Private _fileName As String
    Private _controllerItem As IControllerPlayListItem

    ''' <summary>
    ''' Both arguments are required. The target name keeps only the last component of
    ''' ProposedFileName, so "movies/clip.mp4" becomes "clip.mp4".
    ''' </summary>
    Public Sub New(ByVal receiver As IMediaDataReceiver, ByVal item As IControllerPlayListItem)
        If receiver Is Nothing Then
            Throw New ArgumentNullException("receiver", _
                                            "receiver is nothing.")
        End If
        If item Is Nothing Then
            Throw New ArgumentNullException("item", _
                                            "item is nothing.")
        End If

        _dataReceiver = receiver
        _fileName = Path.GetFileName(item.ProposedFileName)
        _controllerItem = item

        ' Handlers are attached by hand rather than through WithEvents, so Dispose must remove
        ' them.
        AddHandler _dataReceiver.DataIntegrityError, AddressOf _dataReceiver_DataIntegrityError
        AddHandler _dataReceiver.DataCorruptionError, AddressOf _dataReceiver_DataCorruptionError
        AddHandler _dataReceiver.DownloadComplete, AddressOf _dataReceiver_DownloadComplete
    End Sub

    ''' <summary>
    ''' DownloadCompleted is raised before OperationComplete.
    ''' </summary>
    Private Sub _dataReceiver_DownloadComplete(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent DownloadCompleted(Me, EventArgs.Empty)
        RaiseEvent OperationComplete(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Corruption and integrity failures from the receiver become OperationError events that carry
    ''' their resource messages.
    ''' </summary>
    Private Sub _dataReceiver_DataCorruptionError(ByVal sender As Object, _
                                                  ByVal e As EventArgs)
        OnOperationError(New OperationErrorEventArgs(My.Resources.DataCorruptionErrorText))
    End Sub

    Private Sub _dataReceiver_DataIntegrityError(ByVal sender As Object, ByVal e As EventArgs)
        OnOperationError(New OperationErrorEventArgs(My.Resources.DataIntegrityErrorText))
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The base class's disposed flag keeps a repeated call from disposing the receiver twice;
        ' the handlers are removed after the receiver is disposed.
        If Not Me.disposed And disposing Then
            Log.Debug("Disposing IMediaDataReceiver")
            _dataReceiver.Dispose()

            RemoveHandler _dataReceiver.DataIntegrityError, AddressOf _dataReceiver_DataIntegrityError
            RemoveHandler _dataReceiver.DataCorruptionError, AddressOf _dataReceiver_DataCorruptionError
            RemoveHandler _dataReceiver.DownloadComplete, AddressOf _dataReceiver_DownloadComplete
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public ReadOnly Property FileLength() As Long Implements Common.Interfaces.IOperationProgress.FileLength
        Get
            ' With no receiver, the null-conditional read yields Nothing, which becomes 0 in the
            ' Long result; the other progress properties below behave the same way.
            Return _dataReceiver?.FileLength
        End Get
    End Property

    Public ReadOnly Property IsDataCorrupted As Boolean Implements ICancellableOperationProgress.IsDataCorrupted
        Get
            Return _dataReceiver?.DataCorrupted
        End Get
    End Property

    Public ReadOnly Property PercentCompleted() As Double Implements Common.Interfaces.IOperationProgress.PercentCompleted
        Get
            Return _dataReceiver?.PercentCompleted
        End Get
    End Property

    Public ReadOnly Property TargetFileName() As String Implements Common.Interfaces.IOperationProgress.TargetFileName
        Get
            Return _fileName
        End Get
    End Property

    Public Event OperationError As EventHandler(Of Common.Interfaces.OperationErrorEventArgs) Implements Common.Interfaces.IOperationProgress.OperationError

    ''' <summary>
    ''' Overridable so subclasses can react to errors; a null argument is rejected before the event
    ''' is raised.
    ''' </summary>
    Protected Overridable Sub OnOperationError(ByVal e As OperationErrorEventArgs)
        If e Is Nothing Then
            Throw New ArgumentNullException("e", "e is nothing.")
        End If

        RaiseEvent OperationError(Me, e)
    End Sub

    Public Overrides ReadOnly Property TotalSize As Long
        Get
            Return _dataReceiver?.FileLength
        End Get
    End Property

    Public Overrides ReadOnly Property TransferSpeed() As Integer Implements Common.Interfaces.IOperationProgress.TransferSpeed
        Get
            Return _dataReceiver?.DownloadSpeed
        End Get
    End Property

    Public ReadOnly Property WipReceivedData As UInt64 Implements Common.Interfaces.IOperationProgress.WipReceivedData
        Get
            Return _dataReceiver?.WipReceivedData
        End Get
    End Property

    Public Overrides ReadOnly Property ReceivedData As UInt64
        Get
            Return _dataReceiver?.ReceivedData
        End Get
    End Property

    Public Sub Cancel() Implements Common.Interfaces.ICancellableOperationProgress.Cancel
        ' Cancellation marks the task Dirty and is reported as an OperationError with the
        ' cancelled message rather than as a completion.
        _dataReceiver.Cancel()
        Dirty = True
        OnOperationError(New OperationErrorEventArgs(My.Resources.DownloadCancelledMessage))
    End Sub

    Public ReadOnly Property CancelSupported() As Boolean Implements Common.Interfaces.ICancellableOperationProgress.CancelSupported
        Get
            Return True
        End Get
    End Property

    Public Sub StartSave(ByVal path As String) Implements Common.Interfaces.ISavableOperationProgress.StartSave
        ' Runs synchronously: SaveComplete is raised with the receiver's FileInfo only after Save
        ' returns, and an exception from Save propagates without the event.
        Dim info As FileInfo = _dataReceiver.Save(path)
        RaiseEvent SaveComplete(Me, EventArgs.Empty, info)
    End Sub

    Public ReadOnly Property SaveSupported As Boolean Implements Common.Interfaces.ISavableOperationProgress.SaveSupported
        Get
            ' Forwarded from the receiver, unlike CancelSupported, which is always True.
            Return _dataReceiver.SaveSupported
        End Get
    End Property

    Public Event SaveComplete(ByVal sender As Object, ByVal e As System.EventArgs, ByVal info As System.IO.FileInfo) Implements Common.Interfaces.ISavableOperationProgress.SaveComplete

    Public ReadOnly Property Url As String Implements IDownloadTask.Url
        Get
            Return _controllerItem.Url
        End Get
    End Property

    Public Property DisplayName As String Implements IDownloadTask.DisplayName
        Get
            Return _controllerItem.DisplayName
        End Get
        Set(value As String)
            _controllerItem.DisplayName = value
        End Set
    End Property

    ''' <summary>
    ''' Progress, Speed and Size are aliases for PercentCompleted, TransferSpeed and FileLength.
    ''' </summary>
    Public ReadOnly Property Progress As Double Implements IDownloadTask.Progress, IOperationProgress.Progress
        Get
            Return PercentCompleted
        End Get
    End Property

    Public ReadOnly Property Speed As Integer Implements IDownloadTask.Speed
        Get
            Return TransferSpeed
        End Get
    End Property

    Public ReadOnly Property Size As Long Implements IDownloadTask.Size
        Get
            Return FileLength
        End Get
    End Property

    ''' <summary>
    ''' Writes the received movie to targetFileName and returns when it is written; under the
    ''' FileAssociationExtension it is written as SavePlayingItem writes it, the form i264-local reads.
    ''' </summary>
    Public Sub SaveAs(targetFileName As String) Implements IDownloadTask.SaveAs
        ' The extension is compared case-insensitively with the resource value. A match serializes
        ' the item together with the receiver; any other name goes through StartSave and raises
        ' SaveComplete.
        If String.Equals(Path.GetExtension(targetFileName), My.Resources.FileAssociationExtension, StringComparison.InvariantCultureIgnoreCase) Then
            PlayListItemSerializer.Serialize(targetFileName, _controllerItem, _dataReceiver, Nothing)
        Else
            StartSave(targetFileName)
        End If
    End Sub

    Public Event DownloadCompleted As EventHandler Implements IDownloadTask.DownloadCompleted

    Public Event OperationComplete As EventHandler Implements IOperationProgress.OperationComplete

    Public Event [Error] As EventHandler(Of Common.UnhandledExceptionEventArgs) Implements IOperationProgress.Error

    ''' <summary>
    ''' Lets subclasses reach the wrapped item.
    ''' </summary>
    Protected ReadOnly Property ControllerItem As IControllerPlayListItem
        Get
            Return _controllerItem
        End Get
    End Property
End Class
