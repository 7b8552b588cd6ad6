''' <summary>
''' The timing points of an item that the editor marks on the audio, under the names its parts use
''' (so a point may have two names, and ToString gives either); loop n's start is Loop00Start + n.
''' </summary>
Public Enum MediaItemTimingPointsEnum
    None = 0
    ''' <summary>
    ''' The start of the audio played (MediaLength.Start).
    ''' </summary>
    MediaLength = 1
    Cue = MediaLength
    IntroStart = 2
    Intro = IntroStart
    IntroMiddle = 3
    IntroMid = IntroMiddle
    HookStart = 4
    Hook = HookStart
    ExtroStart = 5
    Extro = ExtroStart
    Loop00Start = 1000
    LoopStart = Loop00Start
End Enum
