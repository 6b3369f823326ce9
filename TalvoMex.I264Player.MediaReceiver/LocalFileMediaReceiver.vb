Imports System.IO

''' <summary>
''' LocalFileMediaReceiver use <see cref="FileStream" /> to provide data to player.
''' </summary>
Public Class LocalFileMediaReceiver
    Inherits StreamMediaReceiver

#Region "IPlayerComponent Members"

    Public Overrides Sub Initialize(ByVal initData As Object)
        Log.InfoFormat("Opening file ""{0}""", initData)
        ' FileShare.Read lets others read the file but not write it while it is open. Nothing as
        ' initData fails at ToString.
        MyBase.Initialize(File.Open(initData.ToString, FileMode.Open, FileAccess.Read, FileShare.Read))
    End Sub

#End Region

End Class
