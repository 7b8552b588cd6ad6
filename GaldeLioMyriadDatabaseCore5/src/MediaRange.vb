''' <summary>
''' A range of media ids ([MediaRanges]) kept for one item type, sweepers or not, and what an
''' item made in it starts with (Settings).
''' </summary>
Public Class MediaRange

    ''' <summary>
    ''' What an item of the range starts with: its colours (ARGB, Nothing for the defaults) and
    ''' how the editor normalises its audio (NormaliseMode, to NormaliseLevel percent).
    ''' </summary>
    Public Class MediaRangeSettings
        Public Property BackColor As Integer?
        Public Property TextColor As Integer?
        Public Property NormaliseMode As MyriadMedia.NormaliseModeEnum
        Public Property NormaliseLevel As Integer
    End Class

    Public Property StartMediaId As Integer
    Public Property EndMediaId As Integer

    ''' <summary>
    ''' A MediaItemTypes value.
    ''' </summary>
    Public Property ItemType As Integer
    Public Property IsSweeper As Boolean
    Public Property Settings As New MediaRangeSettings

End Class
