' Event data for a file drop. The constructor rejects Nothing and stores the caller's sequence
' reference without copying it.
Imports System.Collections.Generic
Imports System.Windows.Forms

Public Class FileDropEventArgs
    Inherits EventArgs

    Private _files As IEnumerable(Of String)

    Public Sub New(files As IEnumerable(Of String))
        If (files Is Nothing) Then
            Throw New ArgumentNullException("files", "files is nothing.")
        End If
        _files = files
    End Sub

    Public ReadOnly Property Files() As IEnumerable(Of String)
        Get
            Return _files
        End Get
    End Property
End Class
