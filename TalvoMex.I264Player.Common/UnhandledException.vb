' Turns any unhandled exception, from the AppDomain or from Windows Forms UI threads, into a
' logged, orderly process exit. Register subscribes to both sources, and both route to Handle.
' Handle logs the exception as fatal, flushes buffered log appenders and shows an error dialog
' while DisplayErrorDialog is True. It then queues Application.Exit on the first open form, raises
' the shared UnhandledException event, flushes again and ends the process with exit code 1.
Imports System
Imports System.Windows.Forms
Imports log4net
Imports log4net.Appender
Imports log4net.Core

<Serializable()> _
Public NotInheritable Class UnhandledExceptionEventArgs
    Inherits EventArgs

    Public Sub New(ex As Exception)
        _exception = ex
    End Sub

    Public ReadOnly Property Exception() As Exception
        Get
            Return _exception
        End Get
    End Property

    Private _exception As Exception
End Class

Public NotInheritable Class UnhandledExceptionHandler
	Private Sub New()
	End Sub

	Private Shared Sub OnThreadException(sender As Object, e As System.Threading.ThreadExceptionEventArgs)
		Handle(e.Exception)
	End Sub

	''' <summary>
	''' Each call adds another pair of subscriptions.
	''' </summary>
	Public Shared Sub Register()
		AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
		RegisterApplicationThreadException()
	End Sub

	Public Shared Sub RegisterApplicationThreadException()
		AddHandler Application.ThreadException, AddressOf OnThreadException
	End Sub

    ''' <summary>
    ''' Only appenders derived from BufferingAppenderSkeleton hold unwritten events; Flush(True)
    ''' writes them even from lossy buffers, so the fatal entry reaches its target before the
    ''' process ends.
    ''' </summary>
    Private Shared Sub FlushLog()
        For Each appender As IAppender In log4net.LogManager.GetRepository().GetAppenders()
            Dim bufferingAppender As BufferingAppenderSkeleton = TryCast(appender, BufferingAppenderSkeleton)
            If bufferingAppender IsNot Nothing Then
                bufferingAppender.Flush(True)
            End If
        Next
    End Sub

	Private Shared Sub Handle(exception As Exception)
		Dim logger As log4net.ILog = log4net.LogManager.GetLogger("UNHANDLED EXCEPTION")
		logger.Fatal("", exception)
        FlushLog()

		' The dialog is skipped once shutdown or unload has begun, when showing UI can't be relied
		' on.
		If DisplayErrorDialog AndAlso (Not Environment.HasShutdownStarted) AndAlso (Not AppDomain.CurrentDomain.IsFinalizingForUnload()) Then
			Try
				Dim parent As IWin32Window = Nothing
				Try
					' If the main window can't be found, parent stays Nothing and the dialog is
					' shown without an owner.
					parent = TalvoMex.I264Player.Common.Utils.GetMainWindow()
				Catch ex As Exception
				End Try

				MessageBox.Show(parent, String.Format(My.Resources.Resources.String_UnhandledExceptionMessage, Environment.NewLine, exception), My.Application.Info.ProductName, MessageBoxButtons.OK, MessageBoxIcon.[Error])
			Catch ex As Exception
				' Fallback with the raw exception text; if even this fails, the error is ignored
				' and shutdown continues.
				Try
					MessageBox.Show(exception.ToString(), "Exception", MessageBoxButtons.OK, MessageBoxIcon.[Error])
				Catch
				End Try
			End Try
		End If

		'Try closing all forms via BeginInvoke on the UI thread.
		'This avoids the case where we are supressing the MessageBox
		'but the UI thread is in a denied state while control is
		'bubbling up through the message handling callbacks.
		If Application.OpenForms.Count > 0 Then
			Try
				Application.OpenForms(0).BeginInvoke(New MethodInvoker(AddressOf Application.[Exit]))
			Catch
				'We're about to exit. I don't think there is anything we
				'can really do if an exception happens here.
			End Try
		End If

		Try
			' Subscribers get a Nothing sender; their exceptions are logged, not rethrown, so the
			' exit below still happens.
			RaiseEvent UnhandledException(Nothing, New UnhandledExceptionEventArgs(exception))
		Catch e As Exception
			log4net.LogManager.GetLogger("UNHANDLED EXCEPTION").[Error]("Error in unhandled exception event: ", e)
		End Try

        FlushLog()

      	' Ends the process whether or not the queued Application.Exit has run.
      	Environment.[Exit](1)
    End Sub

    Private Shared Sub OnUnhandledException(sender As Object, e As System.UnhandledExceptionEventArgs)
        Handle(CType(e.ExceptionObject, Exception))
    End Sub

    Public Shared Event UnhandledException As EventHandler(Of UnhandledExceptionEventArgs)

    Public Shared Property DisplayErrorDialog As Boolean
        Get
            Return _displayErrorDialog
        End Get
        Set(value As Boolean)
            _displayErrorDialog = value
        End Set
    End Property
    Private Shared _displayErrorDialog As Boolean = True
End Class
