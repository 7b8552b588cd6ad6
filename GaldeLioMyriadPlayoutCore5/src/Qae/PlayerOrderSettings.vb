''' <summary>
''' Which players an item type plays on, when played from a list; NotSet and Unknown leave the
''' choice to the engine (its first free player).
''' </summary>
Public Class PlayerOrderSettings

    Public Enum ItemTypesEnum
        NotSet = 0
        Unknown
    End Enum

End Class
