' Keeps the current user's download tasks in an observable list and persists them as JSON in
' storage named after this class, with one shared instance exported through MEF. Tasks are loaded
' at construction when a user is already logged on, and again after every login. They are saved,
' disposed and cleared on logout, on application exit and on Dispose. The key the list was loaded
' from is remembered, so each user's tasks are written back under that user's own key.
Imports TalvoMex.I264Player.SilverlightGui.DownloadManagerFrontEnd
Imports System.Windows.Browser
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports System.ComponentModel.Composition
Imports System.ComponentModel
Imports System.ComponentModel.Contracts
Imports TalvoMex.I264Player.SilverlightGui.Profile
Imports System.Windows
Imports TalvoMex.Common.View.Contracts
Imports TalvoMex.I264Player.SilverlightGui.Interop
Imports System.Observable
Imports System.Reactive
Imports System.CoreEx
Imports System.Interactive
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Collections.ObjectModel

Namespace DownloadManagerFrontEnd
<PartCreationPolicy(CreationPolicy.Shared)>
<Export()>
Public Class DownloadTaskStorage
    Implements IDisposable

    Const KEY_TASKS As String = "Tasks"
    ''' <summary>
    ''' Key the current list was loaded from; Nothing means no list is loaded, and UnloadTasks then
    ''' skips saving.
    ''' </summary>
    Dim _currentStorageKey As String = Nothing

    Dim ReadOnly _tasks As New ObservableCollection(Of DownloadTaskFrontEnd)

    ReadOnly _storage As IPersistentStorage
    ReadOnly _eventSubscriptions As New DisposableCollection

    Private Sub LoadFromStorage()
        ' For user name "alice" this gives "Tasks_alice".
        _currentStorageKey = String.Format("{0}_{1}", KEY_TASKS, SessionManager.Instance.UserName)
        Dim tasksFromStorage = _storage.LoadObjectOrDefault(Of IEnumerable(Of DownloadTaskFrontEnd))(_currentStorageKey)
        If tasksFromStorage IsNot Nothing Then
            ' Adds each stored task to the existing collection instead of replacing it, so
            ' bindings to Tasks keep the same instance.
            tasksFromStorage.Run(AddressOf _tasks.Add)
        End If
    End Sub

    Sub New()
        ' Storage is named after this type, "DownloadTaskStorage".
        _storage = ServiceManager.GetService(Of IPersistentStorageProvider).GetStorage(Me.GetType().Name)

        If SessionManager.Instance.IsLoggedOn Then
            LoadFromStorage()
        End If

        _eventSubscriptions.Add(
            System.Linq.Observable.FromEvent(
                Sub(h As EventHandler) AddHandler SessionManager.Instance.LoggedIn, h,
                Sub(h As EventHandler) RemoveHandler SessionManager.Instance.LoggedIn, h) _
            .Subscribe(Sub()
                           ' Unloading first saves the previous user's tasks under their own key
                           ' and empties the list; otherwise the new user's tasks would be
                           ' appended to the old ones.
                           UnloadTasks()
                           LoadFromStorage()
                       End Sub))
        _eventSubscriptions.Add(
            System.Linq.Observable.FromEvent(
                Sub(h As EventHandler) AddHandler SessionManager.Instance.LoggedOut, h,
                Sub(h As EventHandler) RemoveHandler SessionManager.Instance.LoggedOut, h) _
             .Subscribe(Sub()
                            UnloadTasks()
                        End Sub))
        _eventSubscriptions.Add(
            System.Linq.Observable.FromEvent(
                Sub(h As EventHandler) AddHandler Application.Current.Exit, h,
                Sub(h As EventHandler) RemoveHandler Application.Current.Exit, h) _
            .Subscribe(Sub()
                           ' Exit goes through Dispose, which saves the tasks and releases these
                           ' subscriptions, this one included.
                           Me.Dispose()
                       End Sub))
    End Sub

    Public ReadOnly Property Tasks As IList(Of DownloadTaskFrontEnd)
        Get
            Return _tasks
        End Get
    End Property

    Private Sub UnloadTasks()
        Debug.WriteLine("UnloadTasks")
        If Not String.IsNullOrEmpty(_currentStorageKey) Then
            _storage.SetValue(_currentStorageKey, JsonConvert.SerializeObject(_tasks))
            _storage.FlushToDisk()
            ' Clearing the key makes a second unload, such as logout followed by exit, skip saving
            ' instead of overwriting the stored tasks with the now empty list.
            _currentStorageKey = Nothing
        End If
        For Each t As DownloadTaskFrontEnd In _tasks
            t.Dispose()
        Next
        _tasks.Clear()
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Later calls do nothing, so tasks are saved and subscriptions disposed at most once.
        If Not Me.disposedValue Then
            If disposing Then
                UnloadTasks()
                _eventSubscriptions.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
End Namespace
