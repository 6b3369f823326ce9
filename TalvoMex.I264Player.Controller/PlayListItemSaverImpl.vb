Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.Common
Imports System.IO
Imports System.Threading
Imports TalvoMex.I264Player.MediaReceiver

''' <summary>
'''播放列表项保存器实现
''' </summary>
''' <remarks></remarks>
Public Class PlayListItemSaverImpl
	Inherits LoggableClass
	Implements IRemoteInvoker

	Public Sub Invoke(ByVal state As Object) Implements IRemoteInvoker.Invoke
		If state Is Nothing Then
			Throw New ArgumentNullException("state", "state is null.")
		End If
		If Not TypeOf state Is PlayListItemSaverState Then
			Throw New ArgumentException("Invalid state", "state")
		End If

		Dim saveThread As New Thread(AddressOf ThreadProc)
		saveThread.IsBackground = True
		saveThread.Name = "PlayListItemSaverImpl"
           saveThread.Start(state)
       End Sub

       Private Sub ThreadProc(ByVal state As Object)
           Dim tempFilePath As String = Nothing
           Dim saverState As PlayListItemSaverState = TryCast(state, PlayListItemSaverState)

           Try
               Dim regularFilePath As String = System.IO.Path.GetFullPath(saverState.FilePath)
               tempFilePath = System.IO.Path.ChangeExtension(regularFilePath, (New Random()).Next().ToString() & ".tmp")

               PlayListItemSerializer.Serialize(tempFilePath, saverState.Item, saverState.Receiver, saverState.ProgressReportSink)

               If File.Exists(regularFilePath) Then
                   File.Delete(regularFilePath)
               End If
               File.Move(tempFilePath, regularFilePath)
               ' The save is complete once the movie file stands under its own name.
               If saverState.ProgressReportSink IsNot Nothing Then
                   saverState.ProgressReportSink.ReportProgress(1)
               End If
           Catch ex As Exception
               Log.Error("Error in SaverImpl.ThreadProc: ", ex)
               If Not String.IsNullOrEmpty(tempFilePath) AndAlso File.Exists(tempFilePath) Then
                   Try
                       File.Delete(tempFilePath)
                   Catch ex2 As Exception
                       Log.Warn("Unable to delete temp file: ", ex2)
                   End Try
               End If

               If saverState.ProgressReportSink IsNot Nothing Then
                   saverState.ProgressReportSink.ReportError(ex)
               End If
           End Try
       End Sub

       Private disposedValue As Boolean = False
       Protected Overridable Sub Dispose(ByVal disposing As Boolean)
           If Not Me.disposedValue Then
               If disposing Then

               End If
           End If

           Me.disposedValue = True
       End Sub
       Public Sub Dispose() Implements IDisposable.Dispose
           Dispose(True)
           GC.SuppressFinalize(Me)
       End Sub

   End Class

   <Serializable()> _
   Friend Class PlayListItemSaverState

       Public Sub New(ByVal filePath As String, ByVal item As IControllerPlayListItem, ByVal receiver As Common.Interfaces.Components.IMediaDataReceiver, ByVal progressReportSink As IProgressReportSink)
           If String.IsNullOrEmpty(filePath) Then
               Throw New ArgumentException("filePath is null or empty.", "filePath")
           End If
           If item Is Nothing Then
               Throw New ArgumentNullException("item", "item is null.")
           End If
           Me._filePath = filePath
           Me._item = item
           Me._receiver = receiver
           Me._progressReportSink = progressReportSink
       End Sub

       Public ReadOnly Property FilePath As String
           Get
               Return _filePath
           End Get
       End Property

       Public ReadOnly Property Item As IControllerPlayListItem
           Get
               Return _item
           End Get
       End Property

       Public ReadOnly Property Receiver As Common.Interfaces.Components.IMediaDataReceiver
           Get
               Return _receiver
           End Get
       End Property

       Public ReadOnly Property ProgressReportSink As IProgressReportSink
           Get
               Return _progressReportSink
           End Get
       End Property

       Private _filePath As String

       Private _item As IControllerPlayListItem

       Private _receiver As Common.Interfaces.Components.IMediaDataReceiver

       Private _progressReportSink As IProgressReportSink
   End Class
