''' <summary>
''' A tile's preferences, kept per user. Each kind of tile has its own subclass, named in
''' KnownType so that a TilePreferencesDictionary holding it can be serialised.
''' </summary>
<DataContract>
<KnownType(GetType(MediaLibraryTilePreferences))>
Public Class TilePreferencesBase

    ''' <summary>
    ''' Adds the preferences to the metrics: text values to properties, numbers to measures.
    ''' </summary>
    Public Overridable Sub GetPreferenceMetrics(properties As Dictionary(Of String, String), measures As Dictionary(Of String, Double))
    End Sub

End Class

''' <summary>
''' The preferences of the tiles, by the tile's name.
''' </summary>
<CollectionDataContract(ItemName:="Tile", KeyName:="Name", ValueName:="Preferences")>
Public Class TilePreferencesDictionary
    Inherits Dictionary(Of String, TilePreferencesBase)
End Class

''' <summary>
''' The media library tile's preferences.
''' </summary>
<DataContract>
Public Class MediaLibraryTilePreferences
    Inherits TilePreferencesBase

    ''' <summary>
    ''' Opens the Smart Info tile on the item selected.
    ''' </summary>
    <DataMember>
    Public Property AutoShowSmartInfo As Boolean

    Public Overrides Sub GetPreferenceMetrics(properties As Dictionary(Of String, String), measures As Dictionary(Of String, Double))
        properties(NameOf(AutoShowSmartInfo)) = AutoShowSmartInfo.ToString
    End Sub

End Class
