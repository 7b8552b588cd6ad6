Namespace Commands

    ''' <summary>
    ''' The area of a script command, the text before its first dot ("Players" in
    ''' "Players.Play(-1,1)"), read ignoring case. The help lists some areas under a second name;
    ''' each second name has the value of the area the processor dispatches, so a script may use
    ''' either. No area is 0: a line whose area does not parse is a legacy one-liner.
    ''' </summary>
    Public Enum AreaEnum
        Commands = 1
        External = 2
        Remote = 3
        System = 4
        Number = 5
        Favourite = 6
        Station = 7
        Media = 8
        Log = 9
        LogView = 10
        SegEdView = 11
        MediaItemInfoView = 12
        Qae = 13
        Players = 14
        Recorders = 15
        Hardware = 16
        OnAir = 17
        Splits = 18
        RemoteCommand = Remote
        Software = System
        Favourites = Favourite
        Schedule = Log
        SegmentEditorView = SegEdView
        Recorder = Recorders
        HardwareLines = Hardware
        SplitGroups = Splits
    End Enum

End Namespace
