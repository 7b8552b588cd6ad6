''' <summary>
''' How the media editor shows an item: the waveform preview or the full audio editor (several
''' names for each, as the editor's parts call them).
''' </summary>
Public Enum EditMediaTypeEnum
    None = 0
    WaveForm = 1
    ''' <summary>
    ''' Each name from here down to FullEdit is an alias with the value 1. Tests and Select Case
    ''' branches on any of them therefore match all of them, and a Select Case that lists two of
    ''' these names as separate cases only ever reaches the first.
    ''' </summary>
    NormalWaveFileOnly = WaveForm
    Sound = WaveForm
    SoundFile = WaveForm
    Translatable = WaveForm
    FullEdit = 2
    ''' <summary>
    ''' The names from here down to Toggle are aliases of FullEdit and share the value 2.
    ''' </summary>
    FullEditor = FullEdit
    AudioEditor = FullEdit
    AudioeditorObject = FullEdit
    FormatFullEditorDialog = FullEdit
    FullAudio = FullEdit
    Audio = FullEdit
    AudioCart = FullEdit
    Psq = FullEdit
    NonTranslatable = FullEdit
    ''' <summary>
    ''' Either of the two, as the user's preference says.
    ''' </summary>
    Toggle = 3
    ''' <summary>
    ''' Edit shares the value 3 with Toggle.
    ''' </summary>
    Edit = Toggle
    ''' <summary>
    ''' Loop is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    [Loop] = 4
End Enum

''' <summary>
''' The values are implicit, counting from 0 in the order written, so inserting a member renumbers
''' every later one.
''' </summary>
Public Enum SmoothEditAudioEditorActionEnum
    SelectAll
    Undo
    Redo
    Cut
    Copy
    CopyToClipboard
    CopySectionToAudioFile
    CopySectionToMediaItem
    Paste
    PasteFromClipboard
    MixPaste
    InsertFileBefore
    InsertFileAfter
    CopySectionToPad
    InsertPadBefore
    InsertPadAfter
    InsertMediaFileBefore
    InsertMediaFileAfter
    TrimToSelection
    DeleteSelection
    [Erase]
    InsertSilence
    InsertNoise
    Reverse
    Amplify
    Normalise
    Vibrato
    Compress
    Expand
    Delay
    Flanger
    Chorus
    Telephone
    DeleteSilence
    Stretch
    PitchShift
    FadeIn
    FadeOut
    RMSNormalise
    Save
    SaveAs
    InsertFile
    MixInsertFile
    Delete
    SendToPad
    SendOutputToPad
    PasteInsert
    PasteOverwrite
    ExportSelection
    SelectionToPad
End Enum

Public Enum SmoothEditTransportStatusEnum
    Stopped = 0
    ''' <summary>
    ''' Stop is bracketed because it is a keyword; it and StatusIdle share the value 0 with Stopped.
    ''' </summary>
    [Stop] = Stopped
    StatusIdle = Stopped
    Playing = 1
    Forward = Playing
    Paused = 2
    Reverse = 3
    Recording = 4
    Record = Recording
End Enum

Public Enum SmoothEditZoomModeEnum
    ZoomFull
    ''' <summary>
    ''' The implicit value after an alias continues from that alias, so ZoomIn is 1, ZoomOut 2,
    ''' ZoomToSelection and its two aliases 3, ZoomToSelectionStart 4, ZoomToSelectionEnd 5 and
    ''' PlayerView 6.
    ''' </summary>
    ZoomOutFull = ZoomFull
    AllView = ZoomFull
    FullWorkingSet = ZoomFull
    ZoomIn
    ZoomOut
    ZoomToSelection
    SelectionView = ZoomToSelection
    Selection = ZoomToSelection
    ZoomToSelectionStart
    ZoomToSelectionEnd
    PlayerView
End Enum

''' <summary>
''' Recording is 3 here but 4 in SmoothEditTransportStatusEnum, so the two enums cannot be cast into
''' each other.
''' </summary>
Public Enum QuickRecorderTransportStatusEnum
    Stopped
    Playing
    Paused
    Recording
End Enum
