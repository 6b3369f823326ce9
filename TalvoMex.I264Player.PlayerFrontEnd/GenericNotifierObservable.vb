' A valueless signal: SendNotification emits Nothing through the base observable's SendNext.
Imports System.Windows.Forms
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces

Class GenericNotifierObservable
    Inherits GenericObservable(Of Object)

    Public Sub SendNotification()
        SendNext(Nothing)
    End Sub
End Class
