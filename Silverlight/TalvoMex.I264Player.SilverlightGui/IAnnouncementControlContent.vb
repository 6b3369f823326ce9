''Marks an announcement control content. 
Public Interface IAnnouncementControlContent
    Property IsShown() As Boolean
    ''' <summary>
    ''' Paired with IsShown so listeners can react when it changes.
    ''' </summary>
    Event IsShownChanged As EventHandler
End Interface
