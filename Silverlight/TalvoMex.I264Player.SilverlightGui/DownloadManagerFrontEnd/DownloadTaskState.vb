' Names seven download task states. Each state has a Display attribute that ties it to a localized
' name in the DownloadManagerStates resource class, so DataAnnotations can look up its display
' name.
Imports System.ComponentModel.DataAnnotations
Namespace DownloadManagerFrontEnd
    Public Enum DownloadTaskState
        <Display(Name:="Stopped", ResourceType:=GetType(My.Resources.DownloadManagerStates))>
        Stopped
        <Display(Name:="Downloading", ResourceType:=GetType(My.Resources.DownloadManagerStates))>
        Downloading
        <Display(Name:="Saving", ResourceType:=GetType(My.Resources.DownloadManagerStates))>
        Saving
        <Display(Name:="Finished", ResourceType:=GetType(My.Resources.DownloadManagerStates))>
        Finished
        ''' <summary>
        ''' The member is bracketed because Error is a reserved word, and its resource key is Error_
        ''' rather than Error.
        ''' </summary>
        <Display(Name:="Error_", ResourceType:=GetType(My.Resources.DownloadManagerStates))>
        [Error]
        <Display(Name:="Deleted", ResourceType:=GetType(My.Resources.DownloadManagerStates))>
        Deleted
        <Display(Name:="Queued", ResourceType:=GetType(My.Resources.DownloadManagerStates))>
        Queued
    End Enum
End Namespace
