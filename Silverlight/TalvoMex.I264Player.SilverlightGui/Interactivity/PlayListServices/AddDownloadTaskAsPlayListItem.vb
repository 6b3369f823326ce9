' Turns the download task bound to Task into a playlist item and hands it to the add logic
' inherited from AddPlayListItemActionBase. The item is a UrlPlayListItem named after the task and
' pointing at the task's URL.
Imports System.Windows
Imports TalvoMex.I264Player.SilverlightGui.DownloadManagerFrontEnd
Imports TalvoMex.I264Player.SilverlightGui.PlayListServices
Namespace Interactivity.PlayListServices
Public Class AddDownloadTaskAsPlayListItem
    Inherits AddPlayListItemActionBase

    Public Shared ReadOnly TaskProperty As DependencyProperty = DependencyProperty.Register(
        "Task",
        GetType(DownloadTaskFrontEnd),
        GetType(AddDownloadTaskAsPlayListItem),
        New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnTaskChanged))

    ''' <summary>
    ''' Forwards each Task change to the overridable instance hook, which does nothing unless a
    ''' subclass overrides it.
    ''' </summary>
    Private Shared Sub OnTaskChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim bh As AddDownloadTaskAsPlayListItem = DirectCast(o, AddDownloadTaskAsPlayListItem)
        If bh IsNot Nothing Then
            bh.OnTaskChanged(DirectCast(e.OldValue, DownloadTaskFrontEnd), DirectCast(e.NewValue, DownloadTaskFrontEnd))
        End If
    End Sub

    Protected Overridable Sub OnTaskChanged(ByVal oldValue As DownloadTaskFrontEnd, ByVal newValue As DownloadTaskFrontEnd)
    End Sub


    Public Property Task() As DownloadTaskFrontEnd
        Get
            Return GetValue(TaskProperty)
        End Get
        Set(ByVal value As DownloadTaskFrontEnd)
            SetValue(TaskProperty, value)
        End Set
    End Property

    Protected Overrides Function GetItems(ByVal parameter As Object) As System.Collections.Generic.IEnumerable(Of IPlayListItem)
        Debug.Assert(Task IsNot Nothing)
        ' Task must be set before the action fires. A missing Task only trips the assertion in
        ' debug builds, and the next line then fails when it reads TaskName.
        Return {New UrlPlayListItem(Task.TaskName, Task.Url)}
    End Function
End Class
End Namespace
