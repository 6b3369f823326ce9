Namespace Interfaces
    ''' <summary>
    ''' Represents one item of playlist.
    ''' </summary>
    ''' <remarks>Prefer to add only read-only properties here.</remarks>
    Public Interface IPlayListItem

        ''' <summary>
        ''' Gets or sets the caption which should be displayed on playlist and used in sorting.
        ''' </summary>
        ''' <remarks>We prefer to add a read-only DisplayName property here. However, the final designation
        ''' of the property has not been decided yet. So currently we allow changing
        ''' DisplayName in the playlist component. When the player's behavior has stabilized,
        ''' PlayListItem's implementation can be changed from a property with both getter and setter
        ''' to just a getter with the playlist holding far less DisplayNames for its items.</remarks>
        Property DisplayName() As String


        ''' <summary>
        ''' Tells the playlist this item can be saved by downloading when players instructed to.
        ''' </summary>
        ReadOnly Property IsSavable() As Boolean


    End Interface

End Namespace
