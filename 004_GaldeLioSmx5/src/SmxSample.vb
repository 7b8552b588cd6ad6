''' <summary>
''' Names for the stream flags of a read sample that SmxOpusReader produces.
''' </summary>
Friend NotInheritable Class SmxSample

    ''' <summary>
    ''' The values are those of the Media Foundation reader flags, which the player tests.
    ''' </summary>
    <Flags>
    Public Enum TrackFlags
        ''' <summary>
        ''' The read failed (MF_SOURCE_READERF_ERROR).
        ''' </summary>
        TrackDeleted = &H1
        ''' <summary>
        ''' The end of the source (MF_SOURCE_READERF_ENDOFSTREAM).
        ''' </summary>
        EndOfMediaSource = &H2
    End Enum

End Class
