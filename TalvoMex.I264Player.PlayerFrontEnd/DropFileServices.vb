Imports System.Drawing
Imports System.Windows.Forms
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.Common

Public Class DropFileServices
    Inherits DispatchObjectImplementerBase
    Implements IDropFileServices

#Region "Private Fields"

    ''' <summary>
    ''' Observable that pushes the list of dropped file paths to subscribers; it is fed only from
    ''' the FileDrop handler below and is disposed with this object.
    ''' </summary>
    Private _onDrop As New GenericObservable(Of IEnumerable(Of String))

    ''' <summary>
    ''' WithEvents lets the Handles clause on the FileDrop handler bind automatically whenever this
    ''' field is assigned.
    ''' </summary>
    Private WithEvents _window As SilverlightFrontEndWindow

#End Region

#Region "Public Contructors"

    Public Sub New(ByVal window As SilverlightFrontEndWindow)
        If window Is Nothing Then
            Throw New ArgumentNullException("window", "window is nothing.")
        End If

        Me._window = window
    End Sub

#End Region

#Region "Public Properties"

    Public ReadOnly Property Window() As SilverlightFrontEndWindow
        Get
            Return Me._window
        End Get
    End Property

    ''' <summary>
    ''' Holds no state of its own: reads and writes pass straight through to the window's
    ''' EnableDropFileSupport flag.
    ''' </summary>
    Public Property Enabled() As Boolean Implements IDropFileServices.Enabled
        Get
            Return Me._window.EnableDropFileSupport
        End Get
        Set(ByVal value As Boolean)
            Me._window.EnableDropFileSupport = value
        End Set
    End Property


    Public ReadOnly Property OnDrop() As IObservable(Of System.Collections.Generic.IEnumerable(Of String)) Implements IDropFileServices.OnDrop
        Get
            Return Me._onDrop
        End Get
    End Property

#End Region

#Region "Protected Methods"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The IsDisposed check keeps a second Dispose call from touching the window or the
        ' observable again.
        If disposing AndAlso Not Me.IsDisposed Then
            ' Drop support on the window is turned off first, and only then is the observable that
            ' drops feed disposed.
            Enabled = False
            _onDrop.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region
    
#Region "Private Methods"

    Private Sub _window_FileDrop(ByVal sender As Object, ByVal e As FileDropEventArgs) Handles _window.FileDrop
        ' BeginInvoke queues the send on the window's UI thread and returns at once, so
        ' subscribers run after this event handler has finished; e.Files is captured by the
        ' lambda.
        Me._window.BeginInvoke(New MethodInvoker(Sub()
                                                     Me._onDrop.SendNext(e.Files)
                                                 End Sub))
    End Sub

#End Region

End Class
